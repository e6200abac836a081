/*
 * Wire polylines and wire labels that are read either from a stream record or from a byte array at
 * a position, and written back in the byte-array layout. The wire record holds a type byte, a
 * style byte, a short length, two shorts, a point count and then X/Y short pairs.
 */
using System;
using System.Linq;
using System.IO;
using System.Windows;

namespace Teldatra.CadLib
{
    public class WSWire : WSLine, WSDataObject.ISelectable, WSDataObject.IChangeable
    {
        protected short Unknown1;

        /// <summary>
        /// sSize counts the 4 type and size bytes already consumed, so only sSize - 4 bytes are
        /// read. If fewer arrive, no field is set.
        /// </summary>
        public WSWire(UInt16 sTyp, UInt16 sSize, Stream Str) 
        {
            this.Color = WSDataObject.ColorType.Wire;
            bytes = new byte[sSize - 4];
            if (Str.Read(bytes, 0, (sSize - 4)) == (sSize - 4))
            {
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                Unknown1 = BitConverter.ToInt16(bytes, 2);
                Thickness = 1;
                // The style is the high byte of the type word.
                Style = (byte)((sTyp >> 8));
                // Points start at offset 6 and the loop stops when fewer than 4 bytes remain. With
                // sSize 18 there are 14 bytes, upper bound 13, so points are read at 6 and 10.
                for (Int32 ii = 6; ii + 3 <= bytes.GetUpperBound(0); ii += 4)
                {
                    Points.Add(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, ii), BitConverter.ToInt16(bytes, ii + 2)));
                }
                // Needs at least one point to have been read.
                Position = Points.First();
            }
        }
        public WSWire(ref byte[] bytes, ref int pos)
        {

            Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
            Unknown1 = BitConverter.ToInt16(bytes, pos + 6);
            Style = bytes[pos + 1];
            // Only the low byte of the point count is read.
            int pointCount = bytes[pos + 8];
            // Points start at pos + 10. The bound keeps each 4-byte pair inside the array, so a
            // count larger than the data holds reads fewer points.
            for (Int32 ii = 1; ii <= pointCount && pos + 10 + ii * 4 <= bytes.Length; ii++)
            {
                Points.Add(new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 6 + ii * 4), BitConverter.ToInt16(bytes, pos + 8 + ii * 4)));
            }
            Position = Points.First();
            // pos moves on by the record length stored at pos + 2, not by the count of bytes read
            // for the points.
            pos = pos + BitConverter.ToInt16(bytes, pos + 2);
            Color = WSDataObject.ColorType.Wire;
            Thickness = 1;
        }

        /// <summary>
        /// Writes the same layout that the byte-array constructor reads, with the point count as a
        /// full short.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Wire);
            writer.Write(Style);
            writer.Write((short) Length);
            writer.Write(Reserved1);
            writer.Write(Unknown1);
            writer.Write((Int16)Points.Count);
            foreach (WSDataObject.WSPoint point in Points)
            {
                writer.Write(point.X);
                writer.Write(point.Y);
            }
        }
    }

    public class WSWireText : WSText, WSDataObject.ISelectable, WSDataObject.IChangeable
    {
        public WSWireText():base()
        {
            this.Color = WSDataObject.ColorType.WireText;
        }
        public WSWireText(UInt16 sTyp, UInt16 sSize, Stream Str)
            : base(sTyp, sSize, Str)
        {
            this.Color = WSDataObject.ColorType.WireText;
        }
        public WSWireText(ref byte[] bytes, ref int pos)
            : base(ref bytes, ref pos)
        {
            this.Color = WSDataObject.ColorType.WireText;
        }
        /// <summary>
        /// A type byte, the Id as one byte, the length, the fixed fields and the position, followed
        /// by the main text and two auxiliary texts.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.WireText);
            writer.Write((byte)Id);
            writer.Write((short)Length);
            writer.Write(Reserved1);
            writer.Write(FontSize);
            writer.Write((byte)Padding);
            writer.Write((short)Orientation);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(GetBytes(m_Value));
            writer.Write(WSText.GetAuxBytes(m_Value2));
            writer.Write(WSText.GetAuxBytes(m_Value3));
        }
    }

}
