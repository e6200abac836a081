/*
 * Reads, holds and writes a rectangle record that carries two text labels, Name and Id, which
 * render, move and select together with the frame. A record comes either from a stream whose four
 * header bytes the caller has already consumed, or from a byte buffer positioned at that header.
 * Both readers take the frame fields and two eight-byte label headers, then pass a shared sub-part
 * offset first to Name and then to Id. Write emits the same layout in the same order, so the two
 * readers and Write must change together.
 */
using System;
using System.Collections;
using System.IO;
using System.Collections.Generic;

// Namespace
namespace Teldatra.CadLib
{
    // Class
    public class WSAOKRect : WSRect, WSDataObject.ISelectable, WSDataObject.IMeasurePartBorder
    {
        // Member Fields
        private WSAOKText m_Id;
        private WSAOKText m_Name;

        /// <summary>
        /// Constructor
        /// </summary>
        protected WSAOKRect()
        {
        }

        /// <summary>
        /// sSize counts the whole record including its four header bytes, so the body is sSize - 4;
        /// e.g. sSize 40 gives a 36-byte body. Fields are parsed only when one Read call returned
        /// the full body and it holds at least the 30 fixed bytes. Otherwise the object keeps
        /// default values and has no Name or Id text.
        /// </summary>
        public WSAOKRect(UInt16 sTyp, UInt16 sSize, Stream Str)
        {
            int length = sSize - 4;
            bytes = new byte[Math.Max(length, 0)];
            if (length >= 0 && Str.Read(bytes, 0, length) == length && length >= 30)
            {
                // Body layout: 0 Reserved1, 2 Unknown12, 3 colour, 4 thickness, 5 style, 6-13 the
                // two corners as Int16 pairs, 14-21 the Name label header, 22-29 the Id label
                // header, and 30 onward the sub-parts.
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                Unknown12 = bytes[2];
                Color = (WSDataObject.ColorType)bytes[3];
                Thickness = bytes[4];
                Style = bytes[5];
                Point1 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, 6), BitConverter.ToInt16(bytes, 8));
                Point2 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, 10), BitConverter.ToInt16(bytes, 12));
                // Position is the top-left of the two corners; e.g. corners (10,40) and (30,5)
                // give (10,5).
                this.Position = new WSDataObject.WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
                int pos = 14;
                // p is the sub-part offset. It is passed by ref to Name and then to Id, so Id
                // reads from where Name stopped.
                int p = 30;
                // Each label header is a font-size byte, a padding byte and an Int16 orientation,
                // followed by Int16 X and Y.
                m_Name = new WSAOKText(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 4), BitConverter.ToInt16(bytes, pos + 6)), bytes[pos + 0], (WSText.TextPadding)bytes[pos + 1], (WSText.TextOrientation)BitConverter.ToInt16(bytes, pos + 2), ref bytes, ref p, this);
                m_Id = new WSAOKText(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 12), BitConverter.ToInt16(bytes, pos + 14)), bytes[pos + 8], (WSText.TextPadding)bytes[pos + 9], (WSText.TextOrientation)BitConverter.ToInt16(bytes, pos + 10), ref bytes, ref p, this);
            }
        }

        /// <summary>
        /// pos points at the record header inside a larger buffer, so every body field sits 4 bytes
        /// further on. The Int16 at pos+2 is the record length.
        /// </summary>
        public WSAOKRect(ref Byte[] bytes, ref int pos)
        {
            this.Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
            Unknown12 = bytes[pos + 6];
            this.Color = (WSDataObject.ColorType)bytes[pos + 7];
            this.Thickness = bytes[pos + 8];
            this.Style = bytes[pos + 9];
            this.Point1 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 10), BitConverter.ToInt16(bytes, pos + 12));
            this.Point2 = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 14), BitConverter.ToInt16(bytes, pos + 16));
            this.Position = new WSDataObject.WSPoint(Math.Min(Point1.X, Point2.X), Math.Min(Point1.Y, Point2.Y));
            // p1 is the start of the two label headers, and p2 is the start of the sub-parts
            // shared by Name and then Id.
            int p1=pos+18;
            int p2=pos+34;
            m_Name = new WSAOKText(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, p1 + 4), BitConverter.ToInt16(bytes, p1 + 6)), bytes[p1 + 0], (WSText.TextPadding)bytes[p1 + 1], (WSText.TextOrientation)BitConverter.ToInt16(bytes, p1 + 2), ref bytes, ref p2, this);
            m_Id = new WSAOKText(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, p1 + 12), BitConverter.ToInt16(bytes, p1 + 14)), bytes[p1 + 8], (WSText.TextPadding)bytes[p1 + 9], (WSText.TextOrientation)BitConverter.ToInt16(bytes, p1 + 10), ref bytes, ref p2, this);
            // pos advances by the declared record length, not by what the labels consumed; e.g.
            // pos 100 with length 52 moves to 152.
            pos = pos + BitConverter.ToInt16(bytes, pos + 2);
        }
        
        public override void RenderTo(System.Collections.IList List)
        {
            base.RenderTo(List);
            m_Name.RenderTo(List);
            m_Id.RenderTo(List);
        }

        /// <summary>
        /// Builds only the base rectangle; Name and Id are not created here.
        /// </summary>
        protected WSAOKRect(WSDataObject.WSPoint abspos)
            : base(abspos)
        { }

        /// <summary>
        /// Only the base reader runs, so the label headers and sub-parts are not parsed and Name
        /// and Id are not created.
        /// </summary>
        public WSAOKRect(WSDataObject.WSPoint abspos, ref Byte[] bytes, ref int pos)
            : base(abspos, ref bytes, ref pos)
        { }

        private Byte Unknown12;

        public override int Length
        {
            get
            {
                // 34 is the four header bytes plus the 30 fixed body bytes that come before the
                // sub-parts.
                return m_Id.Length + m_Name.Length + 34;
            }
        }

        public override void Write(BinaryWriter writer)
        {
            // The header is the object type byte, a zero byte and the Int16 total length, which is
            // what the buffer reader skips and uses to advance.
            writer.Write((Byte)ObjectType.AOKRect);
            writer.Write((Byte)0);
            writer.Write((Int16)this.Length);
            writer.Write(Reserved1);
            writer.Write(Unknown12);
            writer.Write((Byte)Color);
            writer.Write(Thickness);
            writer.Write(Style);
            writer.Write(Point1.X);
            writer.Write(Point1.Y);
            writer.Write(Point2.X);
            writer.Write(Point2.Y);
            writer.Write(m_Name.FontSize);
            writer.Write((Byte)m_Name.Padding);
            writer.Write((Int16)m_Name.Orientation);
            writer.Write(m_Name.Position.X);
            writer.Write(m_Name.Position.Y);            
            writer.Write(m_Id.FontSize);
            writer.Write((Byte)m_Id.Padding);
            writer.Write((Int16)m_Id.Orientation);
            writer.Write(m_Id.Position.X);
            writer.Write(m_Id.Position.Y);
            // Name's sub-part is written before Id's, the order both readers consume them in.
            m_Name.WriteSubPart(writer);
            m_Id.WriteSubPart(writer);            
        }

        public WSAOKText Id {
            get { return m_Id; }
        }
        public WSAOKText Name
        {
            get { return m_Name; }
        }

        public override bool IsSelected(WSDataObject.WSPoint Pos1, WSDataObject.WSPoint Pos2, WSDataObject.SelectionMode Mode)
        {
            // Partial selection also matches when either label is hit; full selection tests only
            // the frame.
            switch (Mode)
            {
                case WSDataObject.SelectionMode.Select_Partial:
                    return base.IsSelected(Pos1, Pos2, Mode) || m_Name.IsSelected(Pos1, Pos2, Mode) || m_Id.IsSelected(Pos1, Pos2, Mode);
                case WSDataObject.SelectionMode.Select_Full:
                    return base.IsSelected(Pos1, Pos2, Mode);
                default:
                    return false;
            }
        }

        /// <summary>
        /// Left empty, so a reference move changes neither the frame nor the labels.
        /// </summary>
        public override void MoveReference(WSDataObject.WSPoint delta) { }
        public override void Move(WSDataObject.WSPoint delta)
        {
            base.Move(delta);
            m_Name.Move(delta);
            m_Id.Move(delta);
        }

        public override void MovePartial(WSDataObject.WSPoint delta, WSDataObject.WSPoint P1, WSDataObject.WSPoint P2)
        {
            base.MovePartial(delta, P1, P2);
            // Only labels touched by the P1-P2 region move, so a partial drag can leave a label
            // where it was.
            if (m_Name.IsSelected(P1, P2, WSDataObject.SelectionMode.Select_Partial))
                m_Name.Move(delta);
            if (m_Id.IsSelected(P1, P2, WSDataObject.SelectionMode.Select_Partial))
                m_Id.Move(delta);
        }

        public WSDataObject.ISelectable GetObjectByRelativePosition(WSDataObject.WSPoint WSPosition, Type ObjectType)
        {
            // Id is tested before Name, so where both overlap Id is returned. The result is null
            // when neither label matches both the type and the position.
            if (ObjectType.IsAssignableFrom(m_Id.GetType()))
            {
                if (((WSDataObject.ISelectable)m_Id).IsSelected(WSPosition))
                    return m_Id;
            }
            if (ObjectType.IsAssignableFrom(m_Name.GetType()))
            {
                if (((WSDataObject.ISelectable)m_Name).IsSelected(WSPosition))
                    return m_Name;
            }
            return null;
        }
    }
}
