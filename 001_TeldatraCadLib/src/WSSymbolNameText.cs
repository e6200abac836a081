/*
 * Symbol name text with the SymbolName colour. It is either created empty or read from a byte
 * record, and it is written only as a sub-part whose fixed fields follow the text.
 */
using System;
using System.IO;
using System.Windows;
using System.Drawing;

namespace Teldatra.CadLib
{
    public class WSSymbolNameText : WSText, WSDataObject.IChangeable
    {
        public WSSymbolNameText(WSDataObject.WSPoint abspos,WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = WSDataObject.ColorType.SymbolName;
        }
        /// <summary>
        /// GetText takes pos by ref before the fixed fields are read relative to pos: position at
        /// +10 and +12, font size at +14, padding at +15 and orientation at +16. The bytes before
        /// +10 are not kept.
        /// </summary>
        public WSSymbolNameText(WSDataObject.WSPoint abspos, ref byte[] bytes, ref int pos, WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = WSDataObject.ColorType.SymbolName;
            m_Value = GetText(ref bytes, ref pos, 0);
            Position = new WSDataObject.WSPoint(BitConverter.ToInt16(bytes, pos + 10), BitConverter.ToInt16(bytes, pos + 12));
            FontSize = bytes[pos + 14];
            Padding = (TextPadding)bytes[pos + 15];
            Orientation = (TextOrientation)BitConverter.ToInt16(bytes, pos + 16);
        }
        /// <summary>
        /// Writes the text followed by the mode, rect, reference, position, font size, padding and
        /// orientation fields, in the order the reading constructor expects.
        /// </summary>
        public void WriteSubPart(BinaryWriter writer, WSDataObject.PartMode Mode, WSDataObject.WSPoint Rect, WSDataObject.WSPoint Reference)
        {
            writer.Write(GetBytes(m_Value));
            writer.Write((short)Mode);
            writer.Write(Rect.X);
            writer.Write(Rect.Y);
            writer.Write(Reference.X);
            writer.Write(Reference.Y);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(FontSize);
            writer.Write((byte)Padding);
            writer.Write((short)Orientation);
        }
        public override int Length
        {
            get
            {
                // The text length, one more when invisible, padded to even with at least one spare
                // byte, plus 18 fixed bytes. For example, a visible "K1" gives 2, then 4, then 22.
                Int32 Len = Value.Length;
                if (Visible == false) Len++;
                if ((Len & 0x01) != 0) Len++;
                else Len += 2;
                Len += 18;
                return Len;
            }
        }
        /// <summary>
        /// This text is only serialised through WriteSubPart by its owner, so a standalone Write
        /// throws.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            throw new NotSupportedException();
        }
    }

}
