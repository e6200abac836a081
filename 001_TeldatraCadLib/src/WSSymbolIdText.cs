/*
 * Renders and serializes a symbol's ID label as a WPF text element. RenderTo builds a styled
 * TextBlock, widens the shared MinPoint/MaxPoint bounds and appends it to the caller's list. The
 * byte constructor reads a label record, WriteSubPart writes the same fields back, and Length
 * reports the record's size.
 */
using System;
using System.Collections;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace Teldatra.CadLib
{
    public class WSSymbolIdText : WSText, WSDataObject.IChangeable
    {
        #region IChangeable Members

        public override void RenderTo(IList List)
        {
            // Hidden labels are still drawn when ShowInvisible is set; empty values add nothing to
            // the list or bounds.
            if (Visible || ShowInvisible)
            {
                if (m_Value.Length > 0)
                {
                    TextBlock Txt = new TextBlock();
                    // Black rendering and highlighting both override the palette colour with
                    // MonochromeBrush.
                    Txt.Foreground = m_RenderBlack || m_DoHighlight ? MonochromeBrush : Colors[(byte)Color];
                    if (m_OpaqueIdText)
                    {
                        if (m_RenderBlack)
                        {
                            Txt.Background = Brushes.White;
                        }
                        else
                        {
                            Txt.Background = Colors[(byte)ColorType.Background];        // Opaque Symbol ID label
                        }
                    }
                    Txt.Text = m_Value;
                    Txt.FontFamily = cFont;
                    // A zero font size falls back to 1 instead of producing zero-sized text.
                    Txt.FontSize = FontSize > 0 ? FontSize * cFontFactor : 1;
                    ArrangeText(Txt);
                    // Line height is 1.66667 times the font size; for example size 12 gives about
                    // 20, so the top padding below is about 2.
                    double hgt = FontSize > 0 ? FontSize * 1.66667 : 1.66667;
                    Txt.LineHeight   = hgt;
                    Txt.LineStackingStrategy = LineStackingStrategy.BlockLineHeight;
                    Txt.Padding = new Thickness(0, hgt * 0.1, 0, 0);         // Vertical padding, to properly center labels

                    // The bounds can only grow here, so they must be reset elsewhere before a
                    // fresh render.
                    MinPoint.X = Math.Min(MinPoint.X, Txt.Margin.Left);
                    MinPoint.Y = Math.Min(MinPoint.Y, Txt.Margin.Top);
                    MaxPoint.X = Math.Max(MaxPoint.X, Txt.Margin.Left + Txt.DesiredSize.Width);
                    MaxPoint.Y = Math.Max(MaxPoint.Y, Txt.Margin.Top + Txt.DesiredSize.Height);
                    List.Add(Txt);      // add to list of text segments of the symbol !

                    // A highlight pass does not replace the stored TextBlock.
                    if (!m_DoHighlight)
                        m_Text = Txt;
                }
            }
        }

        #endregion

        #region Properties
        public override int Length
        {
            get
            {
                // For example, a visible 5-character value gives 5, rounded up to 6, then 8 more
                // bytes, for 14; an even length gets 2 bytes instead of 1.
                int l = Value.Length;                   // text
                if (!Visible)
                    l += 1;                             // hidden
                if ((l % 2) != 0)
                    l += 1;
                else
                    l += 2;

                l += 2;                                 // font size and text padding
                l += 2;                                 // text orientaion
                l += 4;                                 // text offset x,y
                return l;
            }
        }

        #endregion

        #region Constructor
        public WSSymbolIdText(WSPoint abspos, WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = ColorType.SymbolName;
        }

        /// <summary>
        /// The two Int16 position values come first, so the text starts at offset 4. The later
        /// reads use pos as GetText leaves it.
        /// </summary>
        public WSSymbolIdText(WSPoint abspos, ref byte[] bytes, ref int pos, WSDataObject parent)
        {
            Parent = parent;
            Zero = abspos;
            Color = ColorType.Id;
            Position = new WSPoint(BitConverter.ToInt16(bytes, pos), BitConverter.ToInt16(bytes, pos + 2));
            m_Value = GetText(ref bytes, ref pos, 4);
            FontSize = bytes[pos];
            Padding = (TextPadding)bytes[pos + 1];
            Orientation = (TextOrientation)BitConverter.ToInt16(bytes, pos + 2);
        }

        #endregion

        #region Methods
        public override void Write(BinaryWriter writer)
        {
            // This object can only be written as part of its parent, through WriteSubPart.
            throw new NotSupportedException();
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            // The fields are written in the order the byte constructor reads them.
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(GetBytes(m_Value));
            writer.Write(FontSize);
            writer.Write((byte)Padding);
            writer.Write((Int16)Orientation);
        }
        #endregion
    }
}
