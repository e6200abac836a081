/*
 * Describes a circle by a centre and radius and is the base for arcs. It reads the circle from a
 * full record, a sub-part record or a stream payload, writes it back in either form, and draws it
 * as a WPF ellipse. Sub-part forms keep Position relative to Zero, and ToSubPart and ToMainPart
 * convert between the two forms.
 */
using System;
using System.Collections.Generic;
using System.Collections;
using System.Linq;
using System.IO;
using System.Windows.Media;
using System.Windows.Shapes;
using System.Windows;
using Teldatra.CadLib;

namespace Teldatra.CadLib
{
    public class WSCircle : WSDataObject, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable, WSDataObject.IStyleable
    {
        public override void RenderTo(IList List)
        {
            Ellipse ell = new Ellipse();

            ell.Width = Radius * 2 * cCoordFactor;
            ell.Height = Radius * 2 * cCoordFactor;
            // The reference is shifted by minus Radius on each axis, so the Margin places the
            // ellipse's bounding box rather than its centre. Example: Zero (0,0) with Radius 5
            // uses (-5,-5).
            Point rel = Position.ToPoint(new WSDataObject.WSPoint((short)(Zero.X - Radius), (short)(Zero.Y - Radius)));
            ell.Margin = new Thickness(rel.X, rel.Y, 0, 0);
            ell.StrokeThickness = Thickness != 0 ? (double)Thickness : 1;
            LineStyle(ell, Style);
            ell.Stroke = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(byte)Color];
            List.Add(ell);
        }

        public Int16 Radius
        {
            get;
            set;
        }

        public byte Thickness
        {
            get;
            set;
        }

        public byte Style
        {
            get;
            set;
        }

        /// <summary>
        /// This is the four-byte header plus the 10 payload bytes read at offsets 0..9.
        /// </summary>
        public override int Length { get { return 14; } }

        public WSCircle() { }

        /// <summary>
        /// The type word's high byte carries Style, so sTyp 0x0203 gives Style 2. Fields are parsed
        /// only when the full sSize-4 payload was read; otherwise they keep their defaults.
        /// </summary>
        public WSCircle(ushort sTyp, ushort sSize, Stream Str)
        {
            bytes = new byte[sSize - 4];
            if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
            {
                Style = (byte)(sTyp >> 8);
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                Color = (WSDataObject.ColorType)bytes[2];
                Thickness = bytes[3];
                Position = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6));
                Radius = BitConverter.ToInt16(bytes, 8);
            }
        }

        /// <summary>
        /// pos starts at the record's type byte and advances by the length stored at pos+2. This
        /// skips any trailing bytes and lets subclasses read back from the record's end.
        /// </summary>
        public WSCircle(ref byte[] bytes, ref int pos)
        {
            Style = bytes[pos + 1];
            Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
            Color = (WSDataObject.ColorType)bytes[pos + 6];
            Thickness = bytes[pos + 7];
            Position = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 8), BitConverter.ToInt16(bytes, pos + 10));
            Radius = BitConverter.ToInt16(bytes, pos + 12);
            pos = pos + BitConverter.ToInt16(bytes, pos + 2);
        }

        /// <summary>
        /// A new sub-part starts with Part colour, thickness 1 and style 0.
        /// </summary>
        protected WSCircle(WSDataObject.WSPoint abspos)
        {
            Zero = abspos;
            Style = 0;
            Reserved1 = 0;
            Color = WSDataObject.ColorType.Part;
            Thickness = 1;
        }

        /// <summary>
        /// The sub-part layout has no length field, so the circle always takes a fixed 12 bytes.
        /// </summary>
        public WSCircle(WSDataObject.WSPoint abspos, ref byte[] bytes, ref int pos)
        {
            Zero = abspos;
            Style = bytes[pos + 1];
            Reserved1 = BitConverter.ToInt16(bytes, pos + 2);
            Color = (WSDataObject.ColorType)bytes[pos + 4];
            Thickness = bytes[pos + 5];
            Position = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 6), BitConverter.ToInt16(bytes, pos + 8));
            Radius = BitConverter.ToInt16(bytes, pos + 10);
            pos = pos + 12;
        }

        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Circle);
            writer.Write(Style);
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Radius);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Circle);
            writer.Write(Style);
            writer.Write(Reserved1);
            writer.Write((byte)Color);
            writer.Write(Thickness);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Radius);
        }

        public WSDataObject ToSubPart(WSDataObject.WSPoint abspos)
        {
            return new WSCircle(abspos) { Style = Style, Reserved1 = Reserved1, Color = Color, Thickness = Thickness, Position = Position.Relative(abspos), Radius = Radius };
        }

        /// <summary>
        /// Mode is not consulted. A hit only needs the centre inside the rectangle, and a miss
        /// leaves Selected unchanged.
        /// </summary>
        public bool IsSelected(WSDataObject.WSPoint Pos1, WSDataObject.WSPoint Pos2, WSDataObject.SelectionMode Mode)
        {
            if (AbsolutePosition.IsInRange(Pos1, Pos2))
            {
                Selected = true;
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Tests the point against the square centre±Radius rather than the round outline.
        /// </summary>
        public bool IsSelected(WSDataObject.WSPoint Pos1)
        {
            WSDataObject.WSPoint tpos;
            tpos = AbsolutePosition;
            WSDataObject.WSPoint pos2 = new WSDataObject.WSPoint(Radius, Radius);
            if (Pos1.IsInRange(tpos.Relative(pos2), tpos.Absolute(pos2)))
            {
                Selected = true;
                return true;
            }
            else
                return false;
        }

        public bool Selected
        {
            get;
            set;
        }

        public void Move(WSDataObject.WSPoint delta)
        {
            Position = Position.Absolute(delta);
        }

        /// <summary>
        /// The short casts wrap when centre plus or minus Radius passes the Int16 range.
        /// </summary>
        public void MeasurePartBorder(WSDataObject.WSPoint abspos, ref WSDataObject.WSPoint minpos, ref WSDataObject.WSPoint maxpos)
        {
            WSDataObject.WSPoint tpos;
            tpos = Position.Absolute(abspos);
            minpos.X = Math.Min(minpos.X, (short)(tpos.X - Radius));
            minpos.Y = Math.Min(minpos.Y, (short)(tpos.Y - Radius));
            maxpos.X = Math.Max(maxpos.X, (short)(tpos.X + Radius));
            maxpos.Y = Math.Max(maxpos.Y, (short)(tpos.Y + Radius));
        }

        /// <summary>
        /// Zero takes Absolute(delta) while Position takes Relative(delta), so the two move by
        /// opposite calls.
        /// </summary>
        public void MoveReference(WSDataObject.WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            Position = Position.Relative(delta);
        }

        public WSDataObject ToMainPart()
        {
            // Reserved1 is not copied, and Zero keeps its default.
            return new WSCircle() { Style = Style, Color = Color, Thickness = Thickness, Position = Position.Absolute(Zero), Radius = Radius };
        }

        public void Rotate(WSDataObject.WSPoint RotationPoint)
        {
            Position = Position.Rotate(RotationPoint);
        }

        public void FlipX(WSDataObject.WSPoint FlipPoint)
        {
            Position = Position.FlipX(FlipPoint);
        }

        public void FlipY(WSDataObject.WSPoint FlipPoint)
        {
            Position = Position.FlipY(FlipPoint);
        }
    }
}
