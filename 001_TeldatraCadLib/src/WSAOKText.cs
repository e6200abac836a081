/*
 * Holds a pin-coloured text item parsed from a byte buffer for a parent data object. It is written
 * only as a subpart of its parent, because the standalone Write throws.
 */
using System;
using System.IO;

namespace Teldatra.CadLib
{
    public class WSAOKText : WSText
    {
        public override int Length
        {
            get
            {
                int returnValue = Value.Length;
                if (!Visible) returnValue++;// add null terminator
                // Rounds up to an even length with at least one extra byte. For example, 5 visible
                // chars give 6, 4 give 6, and 4 hidden chars give 5, then 6.
                if ((returnValue & 1) != 0) returnValue++;
                else returnValue += 2;

                return returnValue;
            }
        }



        public WSAOKText(WSDataObject.WSPoint txtpos, byte txtFSize, TextPadding txtPadding, TextOrientation txtOrientation, ref byte[] bytes, ref int pos, WSDataObject parent)
        {
            Parent = parent;
             Color = WSDataObject.ColorType.Pin;
            Position = txtpos;
            FontSize = txtFSize;
            Padding = txtPadding;
            Orientation = txtOrientation;

            // Because pos is passed by reference, GetText can move the caller's read position.
            m_Value = GetText(ref bytes, ref pos, 0);

        }
    
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write(GetBytes(m_Value));
        }
        public override void Write(System.IO.BinaryWriter writer)
        {
            // not to be used in this context.. so throw exception
            throw new NotSupportedException();
        }
    }
}
