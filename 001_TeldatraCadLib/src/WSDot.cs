/*
 * Stores a single drawn point: it is read from a stream payload or a byte-array record, written
 * back as a 10-byte record, drawn as a small ring centred on Position, hit-tested, and moved or
 * mirrored by replacing Position.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows.Shapes;

namespace Teldatra.CadLib
{
    public class WSDot : WSDataObject,ISelectable,IChangeable
    {
        public override void RenderTo(IList List)
        {
            Ellipse Dot = new Ellipse();
            Dot.Width = 6;
            Dot.Height = 6;
            System.Windows.Point P = Position.ToPoint();
            // Margin sets the top-left corner, so subtracting half the 6-unit size centres the
            // ring on P; a dot at (100,50) gets its corner at (97,47).
            Dot.Margin = new System.Windows.Thickness(P.X - 3, P.Y - 3, 0, 0);
            Dot.StrokeThickness = 2;
            Dot.Stroke = (m_RenderBlack || m_DoHighlight) ? MonochromeBrush : Colors[(byte)Color]; ;
            List.Add(Dot);
        }
        /// <summary>
        /// Byte count of Write's record: a type byte, a zero byte and a 2-byte length, then
        /// Reserved1, X and Y, which the constructors read 2 bytes apart.
        /// </summary>
        public override int Length { get { return 10; } }


        public WSDot(ushort sTyp, ushort sSize, Stream Str)
        {
            // sSize counts a 4-byte header, so the payload is sSize-4 bytes, with Reserved1 at 0,
            // X at 2 and Y at 4; if fewer bytes arrive, Reserved1 and Position are not set.
            bytes = new byte[sSize - 4];
            Color = ColorType.Dot;
            if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
            {
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                Position = new WSPoint(BitConverter.ToInt16(bytes, 2), BitConverter.ToInt16(bytes, 4));
            }
        }

        public WSDot(ref byte[] bytes, ref int pos)
        {
            Color = ColorType.Dot;
            Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
            Position = new WSPoint(BitConverter.ToInt16(bytes, pos + 6), BitConverter.ToInt16(bytes, pos + 8));
            // pos starts at the record's type byte, and adding the length stored at pos+2 moves it
            // to the next record; for example, 20 plus 10 gives 30.
            pos += BitConverter.ToInt16(bytes, pos + 2);
        }

        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Dot);
            writer.Write((byte)0x00);
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write(Position.X);
            writer.Write(Position.Y);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            throw new NotSupportedException();
        }


        public bool IsSelected(WSPoint Pos1)
        {
            // A hit anywhere from Position.Relative(3,3) to Position.Absolute(3,3) selects the
            // dot; a miss returns false but leaves an earlier Selected value in place.
            if (Pos1.IsInRange(Position.Relative(new WSPoint(3, 3)), Position.Absolute(new WSPoint(3, 3))))
            {
                Selected = true;
                return true;
            }
            else
                return false;
        }


        public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
        {
            if ((Position.IsInRange(Pos1, Pos2)))
            {
                Selected = true;
                return true;
            }
            else
                return false;

        }

        public void Move(WSPoint delta)
        {
            Position = Position.Absolute(delta);
        }

        public bool Selected { get; set; }

        public void Rotate(WSPoint RotationPoint)
        {
            Position = Position.Rotate(RotationPoint);
        }

        public void FlipX(WSPoint FlipPoint)
        {
            Position = Position.FlipX(FlipPoint);
        }

        public void FlipY(WSPoint FlipPoint)
        {
            Position = Position.FlipY(FlipPoint);
        }
    }
}
