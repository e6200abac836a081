/*
 * Represents a drawing text: a main string that may span several lines and may be flagged hidden,
 * two auxiliary strings, a font size, a rotation, an anchor (Padding) and a Position relative to
 * the reference point Zero. Records come in two layouts. The main layout carries its own length
 * field and is read from a stream after the four-byte type/size words or from a buffer. The
 * sub-part layout has no length field. Write and WriteSubPart emit these two layouts, and Length
 * must match what Write produces. RenderTo builds a Courier New TextBlock, places it with
 * ArrangeText and keeps it in m_Text, which selection, editing and the Value setter then use, so
 * they do nothing until a non-empty text has been rendered. ToSubPart and ToMainPart convert
 * between relative and absolute positions by re-serialising the object and re-reading its bytes.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Collections;

namespace Teldatra.CadLib
{
    /// <summary>
    /// A drawing text that can be selected, moved, edited in place, rotated, flipped and converted
    /// between main and sub-part records.
    /// </summary>
    public class WSText : WSDataObject, WSDataObject.ICombineable, WSDataObject.ISelectable, WSDataObject.ISplitable, WSDataObject.IMeasurePartBorder, WSDataObject.IChangeable
    {
        /// <summary>
        /// Angles are kept in tenths of a degree, so Vertical is 900; the value is stored as an
        /// Int16 in each record, and ArrangeText rotates by minus the value divided by ten.
        /// </summary>
        public enum TextOrientation : short
        {
            Horizontal = 0,
            Vertical = 90 * 10,

            // The same angles under other names, and the steps of 45 degrees.
            Normal = Horizontal,
            _0 = Horizontal,
            _90 = Vertical,
            Degree45 = 45 * 10,
            Degree90 = Vertical,
            Degree135 = 135 * 10,
            Degree180 = 180 * 10,
            Degree225 = 225 * 10,
            Degree270 = 270 * 10,
            Degree315 = 315 * 10
        };
        /// <summary>
        /// Anchor codes stored as one byte of the record; ArrangeText, Rotate and the flip methods
        /// switch only on the nine primary codes, so any other byte read from a file gets no margin
        /// from ArrangeText and no extra shift or swap in Rotate and the flips.
        /// </summary>
        public enum TextPadding : byte
        {
            LeftTop = 0, RightTop = 2, CenterTop = 3 * 2, LeftBottom = 4 * 2, RightBottom = 5 * 2, CenterBottom = 7 * 2,
            LeftMiddle = 3 * 8, RightMiddle = 3 * 8 + 2, CenterMiddle = 3 * 8 + 6,

            // The same codes named row first, and by their value (the top row).
            TopLeft = LeftTop, TopCenter = CenterTop, TopRight = RightTop,
            Left = LeftMiddle, Center = CenterMiddle, Right = RightMiddle,
            BottomLeft = LeftBottom, BottomCenter = CenterBottom, BottomRight = RightBottom,
            Padding0 = LeftTop, Padding2 = RightTop, Padding6 = CenterTop,
            Left_and_Right = LeftMiddle
        };

        /// <summary>
        /// The TextBlock of the latest non-highlight render; selection, editing and the Value
        /// setter all work on it and do nothing while it is null.
        /// </summary>
        protected TextBlock m_Text;

        public bool Visible { get; set; } = true;
        /// <summary>
        /// Global switch: when set, RenderTo also draws texts whose Visible flag is false.
        /// </summary>
        public static bool ShowInvisible = false;
        /// <summary>
        /// Line separator used to count lines in ArrangeText; Split always returns at least one
        /// element, so the divisions there never divide by zero.
        /// </summary>
        protected static string[] split = new string[] { "\r\n" };
        protected static FontFamily cFont = new FontFamily("Courier New");
        /// <summary>
        /// A single-byte encoding, so each character becomes exactly one byte; Length and GetBytes
        /// size their buffers from the character count and rely on this.
        /// </summary>
        public static Encoding m_Encoder = Encoding.GetEncoding("iso-8859-1");

        protected string m_Value;

        /// <summary>
        /// The main text, never null; the setter also refreshes and re-places an already rendered
        /// TextBlock.
        /// </summary>
        public string Value
        {
            get { return m_Value; }
            set
            {
                if (value != null)
                    m_Value = value;
                else
                    m_Value = string.Empty;

                if (m_Text != null)
                {
                    m_Text.Text = m_Value;
                    // Reset first because ArrangeText sets Margin only for the nine known padding
                    // codes; for any other code the block sits at zero margin rather than at its
                    // old place.
                    m_Text.Margin = new Thickness(0.0, 0.0, 0.0, 0.0);
                    ArrangeText(m_Text);
                }
            }
        }

        protected string m_Value2;

        /// <summary>
        /// Stored after the main text in every record; null becomes empty so Length and GetAuxBytes
        /// can use its length.
        /// </summary>
        public string AuxValue1
        {
            get { return m_Value2; }
            set
            {
                if (value != null)
                    m_Value2 = value;
                else
                    m_Value2 = string.Empty;
            }
        }

        protected string m_Value3;

        /// <summary>
        /// Same rules as AuxValue1, stored after it.
        /// </summary>
        public string AuxValue2
        {
            get { return m_Value3; }
            set
            {
                if (value != null)
                    m_Value3 = value;
                else
                    m_Value3 = string.Empty;
            }
        }

        protected void ArrangeText(TextBlock Obj)
        {
            Obj.LayoutTransform = null;
            // Measuring with unlimited space gives the natural, unwrapped size of the text.
            Obj.Measure(new Size(double.PositiveInfinity, double.PositiveInfinity));
            Point drawhere = Position.ToPoint(Zero);
            if (Orientation == TextOrientation.Horizontal)
            {
                switch (Padding)
                {
                    case TextPadding.LeftTop: Obj.Margin = new Thickness(drawhere.X, drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.RightTop: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width, drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.CenterTop: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width / 2, drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.LeftBottom: Obj.Margin = new Thickness(drawhere.X, drawhere.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                    case TextPadding.RightBottom: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width, drawhere.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                    case TextPadding.CenterBottom: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width / 2, drawhere.Y - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                    case TextPadding.LeftMiddle: Obj.Margin = new Thickness(drawhere.X, drawhere.Y - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                    case TextPadding.RightMiddle: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width, drawhere.Y - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                    case TextPadding.CenterMiddle: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Width / 2, drawhere.Y - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), 0.0, 0.0); break;
                }
            }
            else
            {
                // Every non-horizontal orientation takes this branch. The rotation is minus the
                // angle in degrees, so 900 gives -90. The offsets below treat it as a quarter
                // turn: the width moves the text along Y and one line's height moves it along X.
                Obj.LayoutTransform = new RotateTransform(-(short)Orientation / 10);
                switch (Padding)
                {
                    case TextPadding.LeftTop: Obj.Margin = new Thickness(drawhere.X, drawhere.Y - Obj.DesiredSize.Width, 0.0, 0.0); break;
                    case TextPadding.RightTop: Obj.Margin = new Thickness(drawhere.X, drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.CenterTop: Obj.Margin = new Thickness(drawhere.X, drawhere.Y - Obj.DesiredSize.Width / 2, 0.0, 0.0); break;
                    case TextPadding.LeftBottom: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y - Obj.DesiredSize.Width, 0.0, 0.0); break;
                    case TextPadding.RightBottom: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.CenterBottom: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y - Obj.DesiredSize.Width / 2, 0.0, 0.0); break;
                    case TextPadding.LeftMiddle: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y - Obj.DesiredSize.Width, 0.0, 0.0); break;
                    case TextPadding.RightMiddle: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y, 0.0, 0.0); break;
                    case TextPadding.CenterMiddle: Obj.Margin = new Thickness(drawhere.X - Obj.DesiredSize.Height * 0.8 / m_Value.Split(split, StringSplitOptions.None).Count(), drawhere.Y - Obj.DesiredSize.Width / 2, 0.0, 0.0); break;
                }
            }
        }

        /// <summary>
        /// Adds a new TextBlock for a non-empty text that is visible or when ShowInvisible is set,
        /// and widens the shared MinPoint/MaxPoint bounds by the block's placed rectangle.
        /// </summary>
        public override void RenderTo(IList List)
        {
            if (Visible || ShowInvisible)
                if (m_Value.Length > 0)
                {
                    TextBlock NewValue = new TextBlock();
                    // Black or highlighted rendering uses the single monochrome brush; otherwise
                    // the palette entry for the colour chosen by SetColor.
                    NewValue.Foreground = (m_RenderBlack || m_DoHighlight) ? MonochromeBrush : Colors[(byte)Color];
                    NewValue.Text = m_Value;
                    NewValue.FontFamily = cFont;
                    // A stored size of zero still yields a 1.0 font so the block has a measurable
                    // size; otherwise the stored size is multiplied by cFontFactor.
                    NewValue.FontSize = (FontSize > 0) ? (FontSize * cFontFactor) : 1.0;
                    ArrangeText(NewValue);
                    // The line height is 1.66667 times the stored size, so size 6 gives about 10.
                    // It is set after ArrangeText, so it and the padding below do not enter the
                    // size used for the margin and the bounds.
                    var LineHeight = (FontSize > 0) ? (FontSize * 1.66667) : 1.66667;
                    NewValue.LineHeight = LineHeight;
                    NewValue.LineStackingStrategy = LineStackingStrategy.BlockLineHeight;
                    NewValue.Padding = new Thickness(0.0, LineHeight * 0.1, 0.0, 0.0);
                    MinPoint.X = Math.Min(MinPoint.X, NewValue.Margin.Left);
                    MinPoint.Y = Math.Min(MinPoint.Y, NewValue.Margin.Top);
                    MaxPoint.X = Math.Max(MaxPoint.X, NewValue.Margin.Left + NewValue.DesiredSize.Width);
                    MaxPoint.Y = Math.Max(MaxPoint.Y, NewValue.Margin.Top + NewValue.DesiredSize.Height);
                    List.Add(NewValue);
                    // A highlight render adds an extra block but keeps m_Text pointing at the
                    // normal one, which editing and selection use.
                    if (!m_DoHighlight)
                        m_Text = NewValue;
                }
        }

        public TextBox StartEdit()
        {
            TextBox Box = new TextBox();
            return StartEdit(Box);
        }
        /// <summary>
        /// Prepares a TextBox laid over the rendered text with the same font, colour, margin and
        /// content, and hides the TextBlock until EndEdit. Returns null when nothing has been
        /// rendered yet. Tag carries this object so the caller can map the box back to it.
        /// </summary>
        public TextBox StartEdit(TextBox Box)
        {
            if (m_Text != null)
            {
                var tColor = ((SolidColorBrush)SystemColors[(int)ColorType.Background]).Color;
                // The caret takes the inverse of the background colour, so a white background
                // gives a black caret and it stays visible on the transparent box.
                Box.CaretBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(255, (byte)(255 - tColor.R), (byte)(255 - tColor.G), (byte)(255 - tColor.B)));
                Box.Background = null;
                Box.FontFamily = m_Text.FontFamily;
                Box.FontSize = m_Text.FontSize;
                Box.Foreground = m_Text.Foreground;
                Box.AcceptsReturn = true;
                Box.VerticalScrollBarVisibility = ScrollBarVisibility.Auto;
                Box.Margin = m_Text.Margin;
                // A minimum of 80 by 20 keeps very short or empty text editable.
                Box.Width = Math.Max(m_Text.ActualWidth, 80.0);
                Box.Height = Math.Max(m_Text.ActualHeight, 20.0);
                Box.Text = m_Text.Text;
                Box.Tag = this;
                m_Text.Visibility = Visibility.Hidden;
                return Box;
            }
            else
                return null;
        }
        /// <summary>
        /// Shows the TextBlock hidden by StartEdit; it does not copy the box's text back.
        /// </summary>
        public void EndEdit()
        {
            if (m_Text != null)
                m_Text.Visibility = Visibility.Visible;
        }

        /// <summary>
        /// Tests the rendered rectangle against the window Pos1–Pos2: partial mode needs any of its
        /// four corners inside, and full mode needs both opposite corners inside. A hit sets
        /// Selected, a miss leaves Selected as it was, and without a render the result is false.
        /// </summary>
        public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
        {
            if (m_Text != null)
            {
                WSPoint pos1 = new WSPoint(new Point(m_Text.Margin.Left, m_Text.Margin.Top));
                // The far corner: margin plus the measured size.
                WSPoint pos2 = new WSPoint(new Point(m_Text.Margin.Left + m_Text.DesiredSize.Width, m_Text.Margin.Top + m_Text.DesiredSize.Height));
                if (Mode == SelectionMode.Select_Partial)
                {
                    // The two remaining corners, needed when the window covers only the
                    // bottom-left or top-right of the text.
                    WSPoint p3 = new WSPoint(pos1.X, pos2.Y);
                    WSPoint p4 = new WSPoint(pos2.X, pos1.Y);
                    if (pos1.IsInRange(Pos1, Pos2) || pos2.IsInRange(Pos1, Pos2) || p3.IsInRange(Pos1, Pos2) || p4.IsInRange(Pos1, Pos2))
                    {
                        Selected = true;
                        return true;
                    }
                }
                else if ((Mode == SelectionMode.Select_Full) && pos1.IsInRange(Pos1, Pos2) && pos2.IsInRange(Pos1, Pos2))
                {
                    Selected = true;
                    return true;
                }
                return false;
            }
            else
                return false;
        }
        /// <summary>
        /// Point hit test: returns true and sets Selected when Pos1 lies inside the rendered
        /// rectangle.
        /// </summary>
        public bool IsSelected(WSPoint Pos1)
        {
            if (m_Text != null)
            {
                WSPoint pos1 = new WSPoint(new Point(m_Text.Margin.Left, m_Text.Margin.Top));
                WSPoint pos2 = new WSPoint(new Point(m_Text.Margin.Left + m_Text.DesiredSize.Width, m_Text.Margin.Top + m_Text.DesiredSize.Height));
                if (Pos1.IsInRange(pos1, pos2))
                {
                    Selected = true;
                    return true;
                }
                return false;
            }
            else
                return false;
        }
        /// <summary>
        /// Shifts only Position; Zero and any rendered block stay as they are until the next
        /// render.
        /// </summary>
        public void Move(WSPoint delta)
        {
            Position = Position.Absolute(delta);
        }

        /// <summary>
        /// Stored as one byte; zero is rendered with a 1.0 font and makes the Rotate shifts zero.
        /// </summary>
        public virtual byte FontSize { get; set; }
        public TextOrientation Orientation { get; set; }

        public TextPadding Padding { get; set; }

        /// <summary>
        /// The kind of text; it picks the colour in SetColor, so SetColor has to run again after Id
        /// changes.
        /// </summary>
        public TextParameters Id { get; set; }

        /// <summary>
        /// The value under the name the scripts use.
        /// </summary>
        public string Text
        {
            get { return Value; }
            set { Value = value; }
        }

        /// <summary>
        /// The Id of the page holding the text (directly or inside a part), with the text's place
        /// on that page as its point; invalid when the text is on no page.
        /// </summary>
        public PageUri GetPageUri()
        {
            // Climbs the parent chain until a page or the top is reached.
            WSDataObject p = Parent;
            while (p != null && !(p is WSPage))
                p = p.Parent;
            if (p == null)
                return new PageUri(String.Empty);
            PageUri uri = ((WSPage)p).Id;
            uri.Point = AbsolutePosition;
            return uri;
        }

        /// <summary>
        /// Record size in bytes as Write emits it. Each of the three strings is padded to an even
        /// size with at least one zero byte: odd lengths get 1 more, even lengths 2. The hidden
        /// marker counts as one character, and the fixed fields add 14. For example, visible "AB"
        /// with two empty aux strings gives 2+2, then 0+2, then 0+2, plus 14, which is 22.
        /// </summary>
        public override int Length
        {
            get
            {
                int l = m_Value.Length;
                if (!Visible)
                    l++;
                if ((l & 1) != 0)
                    l += 1;
                else
                    l += 2;
                // Because l is even at this point, its parity equals that of the auxiliary string,
                // so the padding matches what GetAuxBytes adds.
                l += m_Value2.Length;
                if ((l & 1) != 0)
                    l += 1;
                else
                    l += 2;
                l += m_Value3.Length;
                if ((l & 1) != 0)
                    l += 1;
                else
                    l += 2;
                // The fields before the strings, which the readers take as 1+1+2+2+1+1+2+2+2
                // bytes: type, Id, length, Reserved1, FontSize, Padding, Orientation, X and Y.
                l += 14;
                return l;
            }
        }

        /// <summary>
        /// An empty text of size 6, horizontal and anchored at the bottom left; Zero and Position
        /// keep their defaults.
        /// </summary>
        public WSText()
        {
            m_Value = "";
            m_Value2 = "";
            m_Value3 = "";
            FontSize = 6;
            Orientation = TextOrientation.Horizontal;
            Padding = TextPadding.LeftBottom;
        }
        /// <summary>
        /// Reads a main-layout record whose type and size words the caller has already consumed.
        /// The high byte of sTyp is the Id, and sSize counts the whole record including those four
        /// bytes, so the offsets below are four less than in the buffer constructor. If the stream
        /// delivers fewer bytes, only the buffer is set.
        /// </summary>
        public WSText(UInt16 sTyp, UInt16 sSize, Stream Str)
        {
            bytes = new byte[sSize - 4];

            if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
            {
                Id = (TextParameters)((byte)(sTyp >> 8));

                // SetColor reads Id, so it has to follow it.
                SetColor();

                Reserved1 = BitConverter.ToInt16(bytes, 0);

                FontSize = bytes[2];
                Padding = (TextPadding)bytes[3];
                Orientation = (TextOrientation)BitConverter.ToInt16(bytes, 4);

                Position = new WSPoint(BitConverter.ToInt16(bytes, 6), BitConverter.ToInt16(bytes, 8));

                int p = 10;
                // The buffer's upper bound limits the search for the end of each auxiliary string.
                int br = bytes.GetUpperBound(0);

                m_Value = GetText(ref bytes, ref p, 0);
                m_Value2 = GetAuxText(ref bytes, ref p, 0, br);
                m_Value3 = GetAuxText(ref bytes, ref p, 0, br);
            }
        }
        /// <summary>
        /// Parses a main-layout record starting at pos. pos is moved past the record by the
        /// record's own length field at pos+2, whatever the strings consume. start keeps the
        /// record's beginning for the string reads, and the auxiliary reads stop at the record's
        /// last byte.
        /// </summary>
        public WSText(ref byte[] bytes, ref int pos)
        {
            Id = (TextParameters)bytes[pos + 1];
            SetColor();

            Reserved1 = BitConverter.ToInt16(bytes, pos + 4);

            FontSize = bytes[pos + 6];
            Padding = (TextPadding)bytes[pos + 7];
            Orientation = (TextOrientation)BitConverter.ToInt16(bytes, pos + 8);

            Position = new WSPoint(BitConverter.ToInt16(bytes, pos + 10), BitConverter.ToInt16(bytes, pos + 12));

            int start = pos;
            pos = pos + BitConverter.ToInt16(bytes, pos + 2);

            m_Value = GetText(ref bytes, ref start, 14);
            m_Value2 = GetAuxText(ref bytes, ref start, 0, pos - 1);
            m_Value3 = GetAuxText(ref bytes, ref start, 0, pos - 1);
        }

        /// <summary>
        /// A new standard text with AbsPos as its reference, offset by (2, -2) and anchored at the
        /// left middle; Value goes through the property, so null becomes empty.
        /// </summary>
        public WSText(WSPoint AbsPos, String Text)
        {
            Zero = AbsPos;
            Position = new WSPoint(2, -2);
            Id = TextParameters.Standard;
            Reserved1 = 0;
            Orientation = TextOrientation.Horizontal;
            FontSize = 6;
            Padding = TextPadding.LeftMiddle;
            Value = Text;
            m_Value2 = "";
            m_Value3 = "";
            SetColor();
        }
        /// <summary>
        /// Parses the sub-part layout written by WriteSubPart, which lacks the length field, so
        /// each field sits two bytes earlier than in the main layout. pos ends just past the last
        /// auxiliary string, and the string searches are bounded only by the end of the whole
        /// buffer.
        /// </summary>
        public WSText(WSPoint abspos, ref byte[] bytes, ref int pos)
        {
            Zero = abspos;
            Id = (TextParameters)bytes[pos + 1];
            SetColor();

            Reserved1 = BitConverter.ToInt16(bytes, pos + 2);

            FontSize = bytes[pos + 4];
            Padding = (TextPadding)bytes[pos + 5];
            Orientation = (TextOrientation)BitConverter.ToInt16(bytes, pos + 6);

            Position = new WSPoint(BitConverter.ToInt16(bytes, pos + 8), BitConverter.ToInt16(bytes, pos + 10));

            int br = bytes.GetUpperBound(0);
            m_Value = GetText(ref bytes, ref pos, 12);
            m_Value2 = GetAuxText(ref bytes, ref pos, 0, br);
            m_Value3 = GetAuxText(ref bytes, ref pos, 0, br);
        }

        /// <summary>
        /// Maps Id to a colour class: standard text and unlisted Ids get Text, the variable and
        /// page number/count fields get Variable, and the part-related fields get Part.
        /// </summary>
        protected void SetColor()
        {
            switch (Id)
            {
                case TextParameters.Standard: Color = ColorType.Text; break;
                case TextParameters.Variable1:
                case TextParameters.Variable2:
                case TextParameters.Variable3:
                case TextParameters.Variable4:
                case TextParameters.Variable5:
                case TextParameters.Variable6:
                case TextParameters.Variable7:
                case TextParameters.Variable8:
                case TextParameters.Variable9:
                case TextParameters.Variable10:
                case TextParameters.PageNr:
                case TextParameters.PageCt: Color = ColorType.Variable; break;
                case TextParameters.FunText:
                case TextParameters.Article:
                case TextParameters.ExtText1:
                case TextParameters.ExtText2:
                case TextParameters.ExtText3:
                case TextParameters.ExtText4:
                case TextParameters.ExtText5:
                case TextParameters.ExtText6:
                case TextParameters.ExtText7:
                case TextParameters.ExtText8:
                case TextParameters.ExtText9:
                case TextParameters.ExtText10:
                case TextParameters.ExtText11:
                case TextParameters.ExtText12:
                case TextParameters.ExtText13:
                case TextParameters.ExtText14:
                case TextParameters.ExtText15:
                case TextParameters.ExtText16:
                case TextParameters.DBFilter:
                case TextParameters.Manufacturer: Color = ColorType.Part; break;
                default: Color = ColorType.Text; break;
            }
        }

        /// <summary>
        /// Reads the main string at pos+start and leaves pos at the start of the next string. The
        /// index FindByte returns is taken as the end; from there it skips one byte for odd lengths
        /// and two for even ones, mirroring GetBytes. For example, "ABC" ends three bytes in and
        /// pos moves one more, to 4; "AB" ends two in and moves two, also to 4. A leading byte 33
        /// marks a hidden text: it sets Visible to false and is dropped from the result.
        /// </summary>
        protected string GetText(ref byte[] bytes, ref int pos, int start)
        {
            int start2 = pos + start;
            pos = FindByte(ref bytes, 0, start2);
            int l2 = pos - start2;
            if ((l2 & 1) != 0)
                pos += 1;
            else
                pos += 2;
            if (bytes[start2] == 33)
            {
                Visible = false;
                return m_Encoder.GetString(bytes, start2 + 1, l2 - 1).Replace("\\n", "\r\n");
            }
            Visible = true;
            return m_Encoder.GetString(bytes, start2, l2).Replace("\\n", "\r\n");
        }
        /// <summary>
        /// Same padding rule as GetText, but with no hidden marker and with the end found by
        /// FindNull no further than stop; stored \n sequences become line breaks again.
        /// </summary>
        static internal string GetAuxText(ref byte[] bytes, ref int pos, int start, int stop)
        {
            int start2 = pos + start;
            pos = FindNull(ref bytes, start2, stop);
            int l2 = pos - start2;
            if ((l2 & 1) != 0)
                pos += 1;
            else
                pos += 2;
            return m_Encoder.GetString(bytes, start2, l2).Replace("\\n", "\r\n");
        }
        /// <summary>
        /// Encodes the main string in its stored form. Line breaks become the two characters \n,
        /// which keeps the length Length computes. A hidden text gets the leading byte 33, and the
        /// zero-filled array leaves one or two terminating zero bytes so the total is even.
        /// </summary>
        protected byte[] GetBytes(string value)
        {
            int l = value.Length;
            if (!Visible)
                l++;
            if ((l & 1) != 0)
                l += 1;
            else
                l += 2;
            byte[] b = new byte[l];
            if (Visible)
                m_Encoder.GetBytes(value.Replace("\r\n", "\\n")).CopyTo(b, 0);
            else
            {
                b[0] = 33;
                m_Encoder.GetBytes(value.Replace("\r\n", "\\n")).CopyTo(b, 1);
            }
            return b;
        }
        /// <summary>
        /// The auxiliary counterpart of GetBytes, without the hidden marker; an empty string gives
        /// two zero bytes.
        /// </summary>
        static internal byte[] GetAuxBytes(string value)
        {
            int l = value.Length;
            if ((l & 1) != 0)
                l += 1;
            else
                l += 2;
            byte[] b = new byte[l];
            m_Encoder.GetBytes(value.Replace("\r\n", "\\n")).CopyTo(b, 0);
            return b;
        }

        /// <summary>
        /// Writes the main layout that the buffer constructor reads back: type, Id, the Length
        /// value, the fixed fields and the three padded strings.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Text);
            writer.Write((byte)Id);
            // Length is computed from the same strings written below, so both must stay in step if
            // the string encoding changes.
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write(FontSize);
            writer.Write((byte)Padding);
            writer.Write((Int16)Orientation);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(GetBytes(m_Value));
            writer.Write(GetAuxBytes(m_Value2));
            writer.Write(GetAuxBytes(m_Value3));
        }

        /// <summary>
        /// The sub-part layout: the same as Write without the length field, read back by the
        /// constructor that takes abspos.
        /// </summary>
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((byte)ObjectType.Text);
            writer.Write((byte)Id);
            writer.Write(Reserved1);
            writer.Write(FontSize);
            writer.Write((byte)Padding);
            writer.Write((Int16)Orientation);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(GetBytes(m_Value));
            writer.Write(GetAuxBytes(m_Value2));
            writer.Write(GetAuxBytes(m_Value3));
        }

        /// <summary>
        /// Makes a copy whose Position is relative to abspos by re-reading this object's bytes with
        /// the sub-part reader.
        /// </summary>
        public WSDataObject ToSubPart(WSPoint abspos)
        {
            byte[] bytes = ToArray();
            int startpos = 2;
            // Starting at index 2 lines the sub-part offsets up with the main layout, with
            // Reserved1 at index 4 and FontSize at 6, since the sub-part layout only lacks the two
            // length bytes. The Id, which that reader takes from its start plus one, is copied
            // into index 3.
            bytes[3] = bytes[1];
            WSText tt = new WSText(abspos, ref bytes, ref startpos);
            tt.Position = tt.Position.Relative(abspos);
            return tt;
        }

        public bool Selected { get; set; }

        /// <summary>
        /// Texts add nothing to a part's border; minpos and maxpos are left untouched.
        /// </summary>
        public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
        { //Do nothing
        }
        /// <summary>
        /// Moves Zero by delta with Absolute and takes Position Relative to the same delta, the two
        /// operations ToMainPart and ToSubPart use to switch between frames.
        /// </summary>
        public void MoveReference(WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            Position = Position.Relative(delta);
        }
        /// <summary>
        /// Makes a copy whose Position is made absolute against Zero, re-reading this object's
        /// bytes with the main-layout reader from index 0.
        /// </summary>
        public WSDataObject ToMainPart()
        {
            byte[] bytes = ToArray();
            int startpos = 0;
            WSText tt = new WSText(ref bytes, ref startpos);
            tt.Position = tt.Position.Absolute(Zero);
            return tt;
        }
        /// <summary>
        /// Rotates Position about RotationPoint and toggles between horizontal and vertical; other
        /// orientations keep their angle. Going from vertical back to horizontal also shifts
        /// Position by the text's extent: the longest line's character count times FontSize, and
        /// the line count times FontSize. For example, "AB\r\nCDE" at size 6 anchored LeftTop moves
        /// by (-18, 12). CenterBottom gets no shift.
        /// </summary>
        public void Rotate(WSPoint RotationPoint)
        {
            Position = Position.Rotate(RotationPoint);
            switch (Orientation)
            {
                case TextOrientation.Horizontal: Orientation = TextOrientation.Vertical; break;
                case TextOrientation.Vertical: Orientation = TextOrientation.Horizontal;
                    var tt = m_Value.Split(new string[] { "\r\n" }, StringSplitOptions.None);
                    var tl = tt.Max(x => x.Length);
                    switch (Padding)
                    {
                        case TextPadding.LeftTop: Position = Position.Absolute(new WSPoint((short)(-tl * FontSize), (short)(tt.Length * FontSize))); break;
                        case TextPadding.RightTop: Position = Position.Absolute(new WSPoint((short)(tl * FontSize), (short)(tt.Length * FontSize))); break;
                        case TextPadding.CenterTop: Position = Position.Absolute(new WSPoint(0, (short)(tt.Length * FontSize))); break;
                        case TextPadding.LeftBottom: Position = Position.Absolute(new WSPoint((short)(-tl * FontSize), 0)); break;
                        case TextPadding.RightBottom: Position = Position.Absolute(new WSPoint((short)(tl * FontSize), 0)); break;
                        case TextPadding.LeftMiddle: Position = Position.Absolute(new WSPoint((short)(-tl * FontSize), (short)(tt.Length * FontSize))); break;
                        case TextPadding.RightMiddle: Position = Position.Absolute(new WSPoint((short)(tl * FontSize), (short)(tt.Length * FontSize))); break;
                        case TextPadding.CenterMiddle: Position = Position.Absolute(new WSPoint(0, (short)(tt.Length * FontSize))); break;
                    }
                    break;
            }
        }
        /// <summary>
        /// Mirrors Position across FlipPoint; only vertical text swaps its left and right anchors,
        /// and centred anchors are kept.
        /// </summary>
        public void FlipX(WSPoint FlipPoint)
        {
            Position = Position.FlipX(FlipPoint);
            if (Orientation == TextOrientation.Vertical)
                switch (Padding)
                {
                    case TextPadding.LeftTop: Padding = TextPadding.RightTop; break;
                    case TextPadding.LeftBottom: Padding = TextPadding.RightBottom; break;
                    case TextPadding.LeftMiddle: Padding = TextPadding.RightMiddle; break;
                    case TextPadding.RightTop: Padding = TextPadding.LeftTop; break;
                    case TextPadding.RightBottom: Padding = TextPadding.LeftBottom; break;
                    case TextPadding.RightMiddle: Padding = TextPadding.LeftMiddle; break;
                }
        }
        /// <summary>
        /// Mirrors Position across FlipPoint; here only horizontal text swaps its left and right
        /// anchors, keeping the top, middle or bottom row.
        /// </summary>
        public void FlipY(WSPoint FlipPoint)
        {
            Position = Position.FlipY(FlipPoint);
            if (Orientation == TextOrientation.Horizontal)
                switch (Padding)
                {
                    case TextPadding.LeftTop: Padding = TextPadding.RightTop; break;
                    case TextPadding.LeftBottom: Padding = TextPadding.RightBottom; break;
                    case TextPadding.LeftMiddle: Padding = TextPadding.RightMiddle; break;
                    case TextPadding.RightTop: Padding = TextPadding.LeftTop; break;
                    case TextPadding.RightBottom: Padding = TextPadding.LeftBottom; break;
                    case TextPadding.RightMiddle: Padding = TextPadding.LeftMiddle; break;
                }
        }

    }
}
