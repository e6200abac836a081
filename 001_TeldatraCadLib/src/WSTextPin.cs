/*
 * Pin name and pin number labels that share the Pin colour and a fixed font size of 6. Their
 * position comes from the caller, and only the text is read from bytes. Each label's Turn sets
 * orientation and padding from the pin's direction, and the two classes use opposite paddings so
 * that name and number sit on opposite sides of the pin.
 */
using System;
using System.IO;
using System.Windows;
using System.Drawing;

namespace Teldatra.CadLib
{
    public class WSPinNameText : WSText, WSDataObject.IChangeable
    {
        /// <summary>
        /// The position is taken from newpos, not from the bytes. GetText reads only the text and
        /// moves pos on.
        /// </summary>
        public WSPinNameText(WSDataObject.WSPoint abspos, WSDataObject.WSPoint newpos, WSPin.PinOrientation PinOrientation, ref byte[] bytes, ref int pos, WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = WSDataObject.ColorType.Pin;
            Position = newpos;

            FontSize = 6;
            // Turn runs before the text is read, so orientation and padding depend only on
            // PinOrientation.
            Turn(PinOrientation);
            m_Value = GetText(ref bytes, ref pos, 0);
        }
        /// <summary>
        /// Left and Right pins get horizontal text; Top and Bottom pins get vertical text. A Left
        /// pin gives LeftMiddle padding for the name, while the number class gives RightMiddle.
        /// </summary>
        public void Turn(WSPin.PinOrientation PinOrientation)
        {
            switch (PinOrientation)
            {
                case WSPin.PinOrientation.Left:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.LeftMiddle;
                    break;
                case WSPin.PinOrientation.Right:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.RightMiddle;
                    break;
                case WSPin.PinOrientation.Top:
                    this.Orientation = TextOrientation.Vertical;
                    this.Padding = TextPadding.RightMiddle;
                    break;
                case WSPin.PinOrientation.Bottom:
                    this.Orientation = TextOrientation.Vertical;
                    this.Padding = TextPadding.LeftMiddle;
                    break;
                // Any other orientation is handled like Right.
                default:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.RightMiddle;
                    break;
            }

        }
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write(GetBytes(m_Value));
        }
        public override int Length
        {
            get
            {
                // The text length, one more when invisible, padded to even with at least one spare
                // byte. "12" gives 4, "123" gives 4, and an invisible "12" gives 3, which becomes
                // 4.
                Int32 Len = Value.Length;
                if (Visible == false) Len++;
                if ((Len & 0x01) != 0) Len++;
                else Len += 2;
                return Len;
            }
        }
        /// <summary>
        /// Pin texts are written only through WriteSubPart, so a standalone Write throws.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            throw new NotSupportedException();
        }
    }

    public class WSPinNrText : WSText, WSDataObject.IChangeable
    {
        public WSPinNrText(WSDataObject.WSPoint abspos, WSDataObject.WSPoint newpos, WSPin.PinOrientation PinOrientation, ref byte[] bytes, ref int pos, WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = WSDataObject.ColorType.Pin;
            Position = newpos;

            FontSize = 6;
            Turn(PinOrientation);
            m_Value = GetText(ref bytes, ref pos, 0);
        }
        /// <summary>
        /// The mirror of the name label's Turn: each direction gets the opposite padding, so the
        /// number sits across the pin from the name.
        /// </summary>
        public void Turn(WSPin.PinOrientation PinOrientation)
        {
            switch (PinOrientation)
            {
                case WSPin.PinOrientation.Left:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.RightMiddle;
                    break;
                case WSPin.PinOrientation.Right:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.LeftMiddle;
                    break;
                case WSPin.PinOrientation.Top:
                    this.Orientation = TextOrientation.Vertical;
                    this.Padding = TextPadding.LeftMiddle;
                    break;
                case WSPin.PinOrientation.Bottom:
                    this.Orientation = TextOrientation.Vertical;
                    this.Padding = TextPadding.RightMiddle;
                    break;
                // Any other orientation is handled like Right.
                default:
                    this.Orientation = TextOrientation.Horizontal;
                    this.Padding = TextPadding.LeftMiddle;
                    break;
            }
        }
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write(GetBytes(m_Value));
        }
        public override int Length
        {
            get
            {
                Int32 Len = Value.Length;
                if (Visible == false) Len++;
                if ((Len & 0x01) != 0) Len++;
                else Len += 2;
                return Len;
            }
        }
        public override void Write(BinaryWriter writer)
        {
            throw new NotSupportedException();
        }
    }
}
