using System;
using System.IO;
using System.Linq;
using System.Windows.Shapes;

namespace Teldatra.CadLib
{
    /// <summary>
    /// New objects with the editor's defaults. Types whose constructors for new objects are not
    /// public are read from a record built here, through their own readers.
    /// </summary>
    public static class WSFactory
    {
        #region Shapes
        public static WSRect CreateWSRect(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            return new WSRect() { Style = (byte)Style, Thickness = (byte)Thickness, Color = Color };
        }

        public static WSFilledRect CreateWSFilledRect(WSDataObject.ColorType Color)
        {
            return new WSFilledRect() { Thickness = 1, Color = Color };
        }

        public static WSCircle CreateWSCircle(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            return new WSCircle() { Style = (byte)Style, Thickness = (byte)Thickness, Color = Color };
        }

        public static WSQuarterCircle CreateWSQuarterCircle(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            return new WSQuarterCircle() { Style = (byte)Style, Thickness = (byte)Thickness, Color = Color };
        }

        public static WSEllipsis CreateWSEllipsis(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            byte[] bytes = Record(WSDataObject.ObjectType.Ellipse, (byte)Style, w =>
            {
                w.Write((Int16)0);
                w.Write((byte)Color);
                w.Write((byte)Thickness);
                w.Write(new byte[8]);
            });
            int pos = 0;
            return new WSEllipsis(ref bytes, ref pos);
        }

        public static WSArc CreateWSArc(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            byte[] bytes = Record(WSDataObject.ObjectType.Arc, (byte)Style, w =>
            {
                w.Write((Int16)0);
                w.Write((byte)Color);
                w.Write((byte)Thickness);
                w.Write(new byte[18]);
            });
            int pos = 0;
            return new WSArc(ref bytes, ref pos);
        }

        /// <summary>
        /// A line without points.
        /// </summary>
        public static WSLine CreateWSLine(int Style, int Thickness, WSDataObject.ColorType Color)
        {
            return new WSLine(WSDataObject.WSPoint.Zero) { Style = (byte)Style, Thickness = (byte)Thickness, Color = Color };
        }

        /// <summary>
        /// A bus without points.
        /// </summary>
        public static WSBus CreateWSBus()
        {
            byte[] bytes = Record(WSDataObject.ObjectType.Bus, 0, w =>
            {
                w.Write((Int16)0);
                w.Write((byte)WSDataObject.ColorType.Bus);
                w.Write((byte)0);
                w.Write((Int16)1);
                w.Write(new byte[4]);
            });
            int pos = 0;
            WSBus Bus = new WSBus(ref bytes, ref pos);
            Bus.Points.Clear();
            return Bus;
        }

        /// <summary>
        /// A wire without points.
        /// </summary>
        public static WSWire CreateWSWire(int Style)
        {
            byte[] bytes = Record(WSDataObject.ObjectType.Wire, (byte)Style, w =>
            {
                w.Write((Int16)0);
                w.Write((Int16)0);
                w.Write((Int16)1);
                w.Write(new byte[4]);
            });
            int pos = 0;
            WSWire Wire = new WSWire(ref bytes, ref pos);
            Wire.Points.Clear();
            return Wire;
        }

        public static WSDot CreateWSDot(WSDataObject.WSPoint Position)
        {
            byte[] bytes = Record(WSDataObject.ObjectType.Dot, 0, w =>
            {
                w.Write((Int16)0);
                w.Write(Position.X);
                w.Write(Position.Y);
            });
            int pos = 0;
            return new WSDot(ref bytes, ref pos);
        }

        /// <summary>
        /// An empty plant/location area at (0,0) with its name (e.g. "=FELD 1") and Id (e.g.
        /// "+2") above its top left corner.
        /// </summary>
        public static WSAOKRect CreateWSAOKRect(string Name, string Id)
        {
            byte[] bytes = Record(WSDataObject.ObjectType.AOKRect, 0, w =>
            {
                w.Write((Int16)0);
                w.Write((byte)0);
                w.Write((byte)WSDataObject.ColorType.Blue);
                w.Write((byte)1);
                w.Write((byte)3);
                w.Write(new byte[8]);
                TextHeader(w, new WSDataObject.WSPoint(2, -2));
                TextHeader(w, new WSDataObject.WSPoint((short)(4 + Name.Length * 6), -2));
                w.Write(WSText.GetAuxBytes(Name));
                w.Write(WSText.GetAuxBytes(Id));
            });
            int pos = 0;
            return new WSAOKRect(ref bytes, ref pos);
        }

        private static void TextHeader(BinaryWriter w, WSDataObject.WSPoint Position)
        {
            w.Write((byte)6);
            w.Write((byte)WSText.TextPadding.LeftBottom);
            w.Write((Int16)WSText.TextOrientation.Horizontal);
            w.Write(Position.X);
            w.Write(Position.Y);
        }

        /// <summary>
        /// A main-form record: type, sub byte, size, then the body.
        /// </summary>
        private static byte[] Record(WSDataObject.ObjectType Type, byte Sub, Action<BinaryWriter> Body)
        {
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter w = new BinaryWriter(m_Stream);
            w.Write((byte)Type);
            w.Write(Sub);
            w.Write((Int16)0);
            Body(w);
            w.Flush();
            byte[] bytes = m_Stream.ToArray();
            BitConverter.GetBytes((Int16)bytes.Length).CopyTo(bytes, 2);
            return bytes;
        }

        /// <summary>
        /// Gives a shape drawn by the editor the dash pattern of a line style.
        /// </summary>
        public static void SetLineStyle(Shape Obj, int Style)
        {
            WSDataObject.SetLineStyle(Obj, (byte)Style);
        }
        #endregion

        #region Contacts
        /// <summary>
        /// A normally-open contact: 20 x 40, pins PinA at the top and PinB at the bottom.
        /// </summary>
        public static WSPart CreateNOPart(string Id, string PinA, string PinB)
        {
            WSPart Part = CreateContact(Id, PinA, PinB, "Schließer");
            AddLine(Part, new WSDataObject.WSPoint(10, 28), new WSDataObject.WSPoint(2, 13));
            return Part;
        }

        /// <summary>
        /// A normally-closed contact: 20 x 40, pins PinA at the top and PinB at the bottom.
        /// </summary>
        public static WSPart CreateNCPart(string Id, string PinA, string PinB)
        {
            WSPart Part = CreateContact(Id, PinA, PinB, "Öffner");
            AddLine(Part, new WSDataObject.WSPoint(10, 12), new WSDataObject.WSPoint(18, 12));
            AddLine(Part, new WSDataObject.WSPoint(10, 28), new WSDataObject.WSPoint(18, 10));
            return Part;
        }

        private static WSPart CreateContact(string Id, string PinA, string PinB, string Name)
        {
            WSPart Part = WSPart.CreateNew(WSDataObject.WSPoint.Zero);
            Part.Mode = WSDataObject.PartMode.Contact;
            Part.Size = new WSDataObject.WSPoint(20, 40);
            Part.Reference = new WSDataObject.WSPoint(10, 0);
            Part.Name.Value = Name;
            Part.Name.Visible = false;
            Part.Id.Value = Id;
            Part.Id.Position = new WSDataObject.WSPoint(-2, 20);
            Part.Id.Padding = WSText.TextPadding.RightMiddle;
            Part.Id.FontSize = 6;
            AddLine(Part, new WSDataObject.WSPoint(10, 0), new WSDataObject.WSPoint(10, 12));
            AddLine(Part, new WSDataObject.WSPoint(10, 28), new WSDataObject.WSPoint(10, 40));
            Part.AddPin(new WSDataObject.WSPoint(10, 0), PinA);
            Part.AddPin(new WSDataObject.WSPoint(10, 40), PinB);
            return Part;
        }

        private static void AddLine(WSPart Part, WSDataObject.WSPoint P1, WSDataObject.WSPoint P2)
        {
            WSLine Line = new WSLine(Part.Position) { Position = P1 };
            Line.Points.Add(P1);
            Line.Points.Add(P2);
            Part.Children.Add(Line);
        }

        /// <summary>
        /// A line on the page through the pins of the part, drawn in place of the part; null for a
        /// part with fewer than two pins.
        /// </summary>
        public static WSLine CreateContactLine(WSPart Part)
        {
            if (Part.Pins.Count < 2)
                return null;
            WSLine Line = new WSLine(WSDataObject.WSPoint.Zero) { Color = WSDataObject.ColorType.Wire };
            Line.Points.AddRange(Part.Pins.Select(x => x.AbsolutePosition));
            Line.Position = Line.Points[0];
            return Line;
        }
        #endregion
    }
}
