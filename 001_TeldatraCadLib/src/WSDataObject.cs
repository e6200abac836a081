/*
 * Defines the abstract base for the drawing records that are read from a binary stream or byte
 * buffer, written back, and rendered as WPF elements, together with the enums, coordinate structs
 * and list types they share. Each record starts with a 16-bit descriptor, whose low byte picks the
 * object type, and a 16-bit size; the Create methods dispatch on that byte to the concrete
 * classes, and those classes supply Write, WriteSubPart, RenderTo and Length. Rendering state
 * lives in static fields that every instance shares: the coordinate scale, the palette,
 * MonochromeBrush, the RenderBlack and DoHighlight flags, the viewport bounds and EncodeMode. For
 * that reason Highlight switches DoHighlight on and off around a single Render call. WSPoint holds
 * 16-bit drawing units and converts them through cCoordFactor, PageUri packs a page number, up to
 * two suffix letters and a point into one 64-bit value, and the two list classes keep each item's
 * Parent in step with its membership.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Media;

using System.IO;
using System.Windows.Media.Animation;
using System.Windows.Shapes;
using System.Collections;
using System.Windows.Controls;

namespace Teldatra.CadLib
{
    /// <summary>
    /// Base of every drawing record; concrete types give the serialized form (Write, WriteSubPart,
    /// Length) and the WPF form (RenderTo), while this class holds the factories and static render
    /// state they all read.
    /// </summary>
    public abstract class WSDataObject
    {
        /// <summary>
        /// Values are the low byte of a record descriptor as matched by both Create methods; a byte
        /// of 0 ends reading with null, and an unlisted byte becomes a WSUnknown record.
        /// </summary>
        public enum ObjectType : byte
        {
            FreeText = 0x0E,
            Rectangle = 0x12,
            Bus = 0x21,
            FilledRect = 0x22,
            Text = 0x26,
            WireText = 0x16,
            Line = 0x31,
            Wire = 0x11,
            Dot = 0x07,
            Part = 0x0F,
            Circle = 0x13,
            Ellipse = 0x23,
            HalfCircle = 0x14,
            QuarterCircle = 0x15,
            Arc = 0x0D,
            AOKRect = 0x0A,
            Image = 0x09,
        }

        /// <summary>
        /// The first sixteen members run 0 to 15 in order and index Colors directly, e.g.
        /// Background is 9, and Colors[9] is Transparent.
        /// </summary>
        public enum ColorType : byte
        {
            Pin,
            PowerPin,
            Dot,
            Bus,
            Frame,
            Shield,
            Grid,
            Wire,
            Text,
            Background,
            WireText,
            Variable,
            Cable,
            Id,
            SymbolName,
            Part,

            // Colour names used by the editor. The palette is indexed by role, so each name is the
            // role whose default brush has that colour; White, Gray, Yellow and DarkBlue have no
            // default entry of their own and take an opaque role entry (overlays use them as masks).
            Red = Pin,
            Green = Dot,
            Blue = Bus,
            Black = Frame,
            White = Text,
            Gray = Cable,
            Yellow = Variable,
            DarkBlue = SymbolName
        }

        /// <summary>
        /// Plug and Socket share the low byte 0x0C and differ only in the high byte (0x01 and
        /// 0x02). Several names share one value, so Enum.ToString may return any one of them.
        /// </summary>
        public enum PartMode : short
        {
            Standard = 0x00,
            Coil = 0x02,
            Contact = 0x03,
            Terminal = 0x04,
            ContactMirror = 0x05,
            MainBlock = 0x07,
            SubBlock = 0x08,
            CableWire = 0x06,
            ContactCollection = 0x09,
            TargetedConnection = 0x0A,
            Shield = 0x0B,
            Plug = 0x010C,
            Socket = 0x020C,

            // Other names for the modes above.
            Unknown = Standard,
            Master = MainBlock,
            Schema = MainBlock,
            Sub = SubBlock,
            SubPart = SubBlock,
            Wire = CableWire,
            ReferencePart = ContactMirror,

            // Modes of the PLC and list functions; values chosen outside the range of the modes above.
            Plc = 0x20,
            SPS = 0x21,
            PLCConfig = 0x22,
            Forced = 0x23,
            ElectricePart = 0x24,
            Module = 0x25,
            Input = 0x26,
            Output = 0x27,
            Symbol = 0x28,
            ProjectID = 0x29,
            Value = 0x2A,
            ValueKey = 0x2B,
            ValueKeyInvKey = 0x2C
        }

        /// <summary>
        /// Electrical is 0; list and diagram pages carry 0x01 in the high byte and mechanical or
        /// graphic pages 0x02, so the high byte groups the types.
        /// </summary>
        public enum PageType : short
        {
            Electrical = 0x00,
            TerminalDiagram = 0x0101,
            PartList = 0x0102,
            CableList = 0x0103,
            CableDiagram = 0x0104,
            Contents = 0x0105,
            ConnectionList = 0x0106,
            ChangeLog = 0x0107,
            CoverSheet = 0x0108,
            PlugDiagram = 0x0109,
            IdList = 0x010A,
            Mechanical = 0x0201,
            DrawingFrame = 0x0202,
            TabletTemplate = 0x0203,
            Graphic = 0x0204,
            DrawingMacro = 0x0205,

            // German names of the page types above.
            Normal = Electrical,
            Schaltplan = Electrical,
            Klemmenplan = TerminalDiagram,
            Materialliste = PartList,
            Kabelliste = CableList,
            Kabelplan = CableDiagram,
            Inhaltsangabe = Contents,
            Verbindungsliste = ConnectionList,
            Änderungsliste = ChangeLog,
            Deckblatt = CoverSheet,
            Steckerplan = PlugDiagram,
            BezugsStromkreisliste = IdList,
            Schaltschrankaufbau = Mechanical,
            Zeichnungsrahmen = DrawingFrame,
            Tablettvorlage = TabletTemplate,
            Grafik = Graphic,
            Zeichnungsmakro = DrawingMacro,

            // Page types of the list printing and the PDF import; values chosen next to their groups.
            Table = 0x010B,
            ComponentList = 0x010C,
            AssisTags = 0x010D,
            PdfPage = 0x0206,
            // The drawing of a single symbol (part), as the board shows it for editing.
            Symbol = 0x0207,
        }

        /// <summary>
        /// Page types under the names of the editor's commands.
        /// </summary>
        public enum PageTypes : short
        {
            /// <summary>
            /// Takes the numeric value of PageType.Mechanical (0x0201), so a cast between the two
            /// enums keeps the page type.
            /// </summary>
            Normal_Mechanical = PageType.Mechanical,
        }

        /// <summary>
        /// Numbered from 1 upward as the sheet size grows, A4 being 1 and A1 being 4.
        /// </summary>
        public enum PageFormat : short
        {
            A4 = 0x01,
            A3 = 0x02,
            A2 = 0x03,
            A1 = 0x04,
        }

        public enum PageOrientation : short
        {
            Horizontal = 0x07,
            Vertical = 0x08
        }

        /// <summary>
        /// Every parameter value lies below 0x80, so Silent can be OR-ed on and masked off again;
        /// for example FunText | Silent is 0x91, and 0x91 &amp; 0x7F gives back 0x11. Variable7 to
        /// Variable10 (0x31 to 0x34) are not contiguous with Variable1 to Variable6 (0x08 to 0x0D).
        /// </summary>
        public enum TextParameters : byte
        {
            Standard = 0x00,
            WireTarget = 0x01,
            ContactTarget = 0x02,
            SubBlockTarget = 0x03,
            PageNr = 0x04,
            PageCt = 0x05,
            VarDate = 0x06,
            Variable1 = 0x08,
            Variable2 = 0x09,
            Variable3 = 0x0A,
            Variable4 = 0x0B,
            Variable5 = 0x0C,
            Variable6 = 0x0D,
            Variable7 = 0x31,
            Variable8 = 0x32,
            Variable9 = 0x33,
            Variable10 = 0x34,
            SPSVariable = 0x10,
            FunText = 0x11,
            Article = 0x12,
            ExtText1 = 0x13,
            ExtText2 = 0x14,
            DBFilter = 0x15,
            ExtText3 = 0x16,
            Manufacturer = 0x18,
            ExtText4 = 0x19,
            ExtText5 = 0x1A,
            ExtText6 = 0x1B,
            ExtText7 = 0x1C,
            ExtText8 = 0x1D,
            OK = 0x21,
            AK = 0x22,
            ExtText9 = 0x28,
            ExtText10 = 0x29,
            ExtText11 = 0x2A,
            ExtText12 = 0x2B,
            ExtText13 = 0x2C,
            ExtText14 = 0x2D,
            ExtText15 = 0x2E,
            ExtText16 = 0x2F,
            SPSText = 0x40,

            // Other names for the parameters above.
            None = Standard,
            Ref = WireTarget,
            Pin = ContactTarget,
            Tabl = SubBlockTarget,
            Text = Standard,
            PageId = PageNr,
            LastPage = PageCt,
            LIST_VAR1 = Variable1,
            LIST_VAR2 = Variable2,
            LIST_VAR3 = Variable3,
            LIST_VAR4 = Variable4,
            LIST_VAR5 = Variable5,
            LIST_VAR6 = Variable6,
            LIST_VAR7 = Variable7,
            LIST_VAR8 = Variable8,
            LIST_VAR9 = Variable9,
            LIST_VAR10 = Variable10,
            Fun = FunText,
            Function = FunText,
            FunctionalText = FunText,
            Funktionstext = FunText,
            FunctionLine = FunText,
            Artikel = Article,
            ArticleNumber = Article,
            ART = Article,
            Hersteller = Manufacturer,
            Zusatz1 = ExtText1,
            Zusatz2 = ExtText2,
            Text1 = ExtText1,
            Text2 = ExtText2,
            SubLine1 = ExtText1,
            SubLine2 = ExtText2,
            SubLine3 = ExtText3,
            SubLine4 = ExtText4,
            SubLine5 = ExtText5,
            SubLine6 = ExtText6,
            SubLine7 = ExtText7,
            SubLine8 = ExtText8,

            // Parameters of the editor, the PLC and the lists; values chosen in the free range
            // below Silent.
            ArtikelText = 0x41,
            Bennenung = 0x42,
            Reference = 0x43,
            ParentId = 0x44,
            PlcAdress = 0x45,
            Source = 0x46,
            Destination = 0x47,
            SymbolId = 0x48,
            Value = 0x49,
            Tag = 0x4A,
            Location = 0x4B,
            LineCable = 0x4C,
            LineCode = 0x4D,
            LineDiam = 0x4E,
            LineInstall = 0x4F,
            ValueAddedTax = 0x50,
            SdiAssemblerText = 0x51,
            Property1 = 0x52,
            Property2 = 0x53,
            Property3 = 0x54,
            Property4 = 0x55,
            Property5 = 0x56,
            Property6 = 0x57,
            Property7 = 0x58,
            Property8 = 0x59,
            Property9 = 0x5A,
            Connection_1 = 0x5B,
            Connection_2 = 0x5C,
            Connection_3 = 0x5D,
            Connection_4 = 0x5E,
            Connection_5 = 0x5F,
            Connection_6 = 0x60,
            Connection_7 = 0x61,
            Connection_8 = 0x62,
            Connection_9 = 0x63,

            /// <summary>
            /// Flag bit OR-ed onto a parameter, e.g. Text | Silent.
            /// </summary>
            Silent = 0x80
        }

        /// <summary>
        /// Passed to ISelectable.IsSelected together with the two corners of a selection box.
        /// </summary>
        public enum SelectionMode
        {
            Select_Partial,
            Select_Full,

            // Other names for partial selection: any corner or overlap with the box selects.
            Select_Part = Select_Partial,
            Select_Window = Select_Partial,
            Intersection = Select_Partial,
        }

        /// <summary>
        /// Version codes as read from a file header; GetVersionId turns them into the decimal
        /// numbers in their names, and SetEncodeMode stores one in EncodeMode.
        /// </summary>
        public enum VersionCode : uint
        {
            V300 = 0x54E38BB1,
            V310 = 0x54E38BB3,
            V500 = 0x55E48DC8,
            V531 = 0x58E4DC89,
            V550 = 0x58E4DC8B,
        }

        #region Variables

        /// <summary>
        /// Equals the starting value of cCoordFactor; the const keeps that value while the static
        /// field may be changed.
        /// </summary>
        protected const double cStartCoordFactor = 0.9449;
        /// <summary>
        /// Multiplies the dash lengths in LineStyle when RenderBlack is set; with the default 10,
        /// style 1 becomes dashes of 80 and gaps of 20.
        /// </summary>
        public static double PrinterResolution = 10;

        /// <summary>
        /// Scale between 16-bit drawing units and WPF units in WSPoint: a drawing X of 100 becomes
        /// 94.49, and 94.49 divides back to 100. Being static, any change affects every conversion
        /// from then on.
        /// </summary>
        protected static double cCoordFactor = 0.9449;
        protected const double cStartFontFactor = 1.6;
        /// <summary>
        /// Starts equal to cStartFontFactor.
        /// </summary>
        protected static double cFontFactor = 1.6;
        protected byte[] bytes;
        /// <summary>
        /// Offset added to Position by AbsolutePosition; it is (0, 0) unless set.
        /// </summary>
        protected WSPoint Zero;
        public short Reserved1;
        /// <summary>
        /// Brush for monochrome drawing. The DoHighlight setter replaces it with the inverted
        /// background colour, and turning DoHighlight off again leaves it unchanged; it returns to
        /// black only when RenderBlack is set to true.
        /// </summary>
        protected static Brush MonochromeBrush = Brushes.Black;
        /// <summary>
        /// MinPoint starts above and MaxPoint below any normal coordinate, so the first point that
        /// widens the bounds replaces both; ResetViewport restores these starting values.
        /// </summary>
        protected static Point MinPoint = new Point(10000, 10000);
        protected static Point MaxPoint = new Point(0, 0);
        /// <summary>
        /// Changed only through SetEncodeMode, which maps any undefined code to V500.
        /// </summary>
        protected static VersionCode EncodeMode = VersionCode.V500;
        protected static bool m_RenderBlack = false;
        protected static bool m_DoHighlight = false;
        /// <summary>
        /// Sixteen brushes indexed by the ColorType roles 0 to 15. SystemColors returns this same
        /// array instance, so writing an entry through it changes what every object renders.
        /// </summary>
        protected static Brush[] Colors = new Brush[] { Brushes.Red, Brushes.Red, Brushes.Green, Brushes.Blue, Brushes.Black, Brushes.Red, Brushes.Transparent, Brushes.Red, Brushes.Blue, Brushes.Transparent, Brushes.Purple, Brushes.Red, Brushes.Black, Brushes.Purple, Brushes.Blue, Brushes.Green };
        protected static bool m_OpaqueIdText = false;

        #endregion

        #region PageUri

        /// <summary>
        /// Packs one page reference into 64 bits, by BitConverter byte index: bytes 0 and 1 hold X,
        /// bytes 2 and 3 hold Y, bytes 4 and 5 hold up to two suffix letters, and bytes 6 and 7
        /// hold the page number. All 0xFF in bytes 4 to 7 marks an invalid value.
        /// </summary>
        public struct PageUri
        {
            /// <summary>
            /// 1 &lt;&lt; 48 adds one to the page number in bytes 6 and 7; cPageFilter keeps only
            /// those two bytes.
            /// </summary>
            public const ulong cPageMultiplier = 0x0001000000000000;
    	    public const ulong cPageFilter = 0xffff000000000000;
    	    
            private ulong m_Value;

            public PageUri(ulong Value)
            {
                m_Value = Value;
            }

            /// <summary>
            /// Reinterprets the bits of the signed value unchanged; ToInt64 reverses it.
            /// </summary>
            public PageUri(long Value)
            {
                byte[] b = BitConverter.GetBytes((ulong)Value);
                m_Value = BitConverter.ToUInt64(b, 0);
            }

            public PageUri(double Value)
            {
                byte[] b = BitConverter.GetBytes((ulong)Value);
                byte[] v = new byte[] { b[0], b[1], 0, 0, b[2], b[3], b[4], b[5] };
                m_Value = BitConverter.ToUInt64(v, 0);
            }

            /// <summary>
            /// Starts from the invalid marker, which stays if nothing parses, e.g. for an empty
            /// string or a dot followed by fewer than three digits.
            /// </summary>
            public PageUri(string Extension)
            {
                byte[] buffer = new byte[] { 0, 0, 0, 0, 0xff, 0xff, 0xff, 0xff };

                int length = Extension.Length;
                if (length > 0)
                {
                    if (Extension[0] == '.')
                    {
                        // Dot form: three or four digits give the page, the rest gives the suffix;
                        // ".0012ab" yields page 12 and suffix "ab", and ".012" yields page 12 with
                        // no suffix.
                        if (length > 3 && Char.IsDigit(Extension[1]) && Char.IsDigit(Extension[2]) && Char.IsDigit(Extension[3]))
                        {
                            if (length > 4)
                            {
                                if (Char.IsDigit(Extension[4]))
                                {
                                    byte[] v = BitConverter.GetBytes(UInt16.Parse(Extension.Substring(1, 4)));
                                    buffer[6] = v[0];
                                    buffer[7] = v[1];
                                    SetAuxChars(Extension.Substring(5), buffer);
                                }
                                else
                                {
                                    byte[] v = BitConverter.GetBytes(UInt16.Parse(Extension.Substring(1, 3)));
                                    buffer[6] = v[0];
                                    buffer[7] = v[1];
                                    SetAuxChars(Extension.Substring(4), buffer);
                                }
                            }
                            else
                            {
                                byte[] v = BitConverter.GetBytes(UInt16.Parse(Extension.Substring(1, 3)));
                                buffer[6] = v[0];
                                buffer[7] = v[1];
                                buffer[4] = 0;
                                buffer[5] = 0;
                            }
                        }
                    }
                    else
                    {
                        // Plain form: the text before the first dot, with slashes removed,
                        // supplies leading digits and a suffix; "12a.3" yields page 12 and suffix
                        // "a", dropping ".3". Text without leading digits makes UInt16.Parse
                        // throw, as does a number above 65535.
                        string part1 = (Extension.Split('.')[0]).Replace("/", String.Empty);
                        int endPos = 0;
                        foreach (char c in part1)
                        {
                            if (!Char.IsNumber(c))
                                break;
                            endPos++;
                        }
                        byte[] v = BitConverter.GetBytes(UInt16.Parse(part1.Substring(0, endPos)));
                        buffer[6] = v[0];
                        buffer[7] = v[1];
                        SetAuxChars(part1.Substring(endPos), buffer);
                    }
                }
                m_Value = BitConverter.ToUInt64(buffer, 0);
            }

            /// <summary>
            /// True only when bytes 4 to 7 all hold 0xFF, the marker the string constructor leaves
            /// when parsing fails.
            /// </summary>
            public bool IsInvalid
            {
                get { return BitConverter.ToUInt32(BitConverter.GetBytes(m_Value), 4) == 0xffffffff; }
            }

            public UInt64 ToUInt64()
            {
                return m_Value;
            }

            public Int64 ToInt64()
            {
                return BitConverter.ToInt64(BitConverter.GetBytes(m_Value), 0);
            }

            /// <summary>
            /// Joins bytes 0, 1 and 4 to 7 into a 48-bit number, so Y is not part of the result.
            /// </summary>
            public Double ToDouble()
            {
                byte[] b = BitConverter.GetBytes(m_Value);
                return BitConverter.ToUInt64(new byte[] { b[0], b[1], b[4], b[5], b[6], b[7], 0, 0 }, 0);
            }

            /// <summary>
            /// The sub-page is X in tenths of the page width, truncated; with X = 450 and width
            /// 1000, page 12 and suffix "ab" give "12ab.4".
            /// </summary>
            public string GetPagePath(WSPage Page)
            {
                int subPage = (int)(Point.X / (double)Page.WSPageSize.X * 10);
                byte[] b = BitConverter.GetBytes(m_Value);
                return BitConverter.ToUInt16(b, 6).ToString() + GetAuxChars(b) + "." + subPage.ToString();
            }

            /// <summary>
            /// Same as the overload above, with the width passed as a number instead of read from a
            /// WSPage.
            /// </summary>
            public string GetPagePath(Int16 PageWidth)
            {
                int subPage = (int)(Point.X / (double)PageWidth * 10);
                byte[] b = BitConverter.GetBytes(m_Value);
                return BitConverter.ToUInt16(b, 6).ToString() + GetAuxChars(b) + "." + subPage.ToString();
            }

            /// <summary>
            /// Page number and suffix, without the sub-page that GetPagePath appends.
            /// </summary>
            public string GetPageId()
            {
                byte[] b = BitConverter.GetBytes(m_Value);
                return BitConverter.ToUInt16(b, 6).ToString() + GetAuxChars(b);
            }

            public int GetPageNumber()
            {
                byte[] b = BitConverter.GetBytes(m_Value);
                return BitConverter.ToUInt16(b, 6);
            }

            /// <summary>
            /// Zero-pads the page to four digits, so page 7 with suffix "a" gives ".0007a", which
            /// the string constructor parses back to the same page and suffix; this round trip
            /// holds for pages up to 9999.
            /// </summary>
            public string GetExtension()
            {
                byte[] b = BitConverter.GetBytes(m_Value);
                return "." + BitConverter.ToUInt16(b, 6).ToString().PadLeft(4, '0') + GetAuxChars(b);
            }

            /// <summary>
            /// The setter rewrites only bytes 0 to 3 and keeps page and suffix. PageUri is a
            /// struct, so setting Point on a copy, such as one returned by a property, leaves the
            /// original unchanged.
            /// </summary>
            public WSPoint Point
            {
                get
                {
                    byte[] b = BitConverter.GetBytes(m_Value);
                    return new WSPoint(BitConverter.ToInt16(b, 0), BitConverter.ToInt16(b, 2));
                }
                set
                {
                    byte[] b = BitConverter.GetBytes(m_Value);
                    byte[] v = BitConverter.GetBytes(value.X);
                    b[0] = v[0];
                    b[1] = v[1];
                    v = BitConverter.GetBytes(value.Y);
                    b[2] = v[0];
                    b[3] = v[1];
                    m_Value = BitConverter.ToUInt64(b, 0);
                }
            }

            /// <summary>X of the point (bytes 0-1).</summary>
            public Int16 X
            {
                get { return Point.X; }
            }

            /// <summary>
            /// Clears point and suffix and adds one to the page; page 65535 wraps the whole value
            /// to 0. An invalid value is returned as it is.
            /// </summary>
            public PageUri GetNextPage()
            {
                if (!IsInvalid)
                    return new PageUri((m_Value & cPageFilter) + cPageMultiplier);
                return this;
            }

            /// <summary>
            /// Decodes bytes 4 and 5 with WSText's shared encoder and indexes s[1], so the decoder
            /// must produce two characters. Only lowercase a to z count, and byte 5 comes first:
            /// bytes 'b','a' give "ab", and a single letter in byte 5 gives that letter.
            /// </summary>
            private string GetAuxChars(byte[] buffer)
            {
                string s = WSText.m_Encoder.GetString(buffer, 4, 2);
                int c = s[1];
                if (c >= 'a' && c <= 'z')
                {
                    c = s[0];
                    if (c >= 'a' && c <= 'z')
                        return (s[1]).ToString() + (s[0]).ToString();
                    else
                        return (s[1]).ToString();
                }
                return String.Empty;
            }

            /// <summary>
            /// Stores one character in byte 5, or two in reverse order (the first in byte 5, the
            /// second in byte 4), which GetAuxChars reads back in the original order; any other
            /// length clears both bytes.
            /// </summary>
            private static void SetAuxChars(string Value, byte[] buffer)
            {
                byte[] b;
                switch (Value.Length)
                {
                    case 1:
                        b = WSText.m_Encoder.GetBytes(Value);
                        buffer[4] = 0;
                        buffer[5] = b[0];
                        return;
                    case 2:
                        b = WSText.m_Encoder.GetBytes(Value);
                        buffer[4] = b[1];
                        buffer[5] = b[0];
                        return;
                    default:
                        buffer[4] = 0;
                        buffer[5] = 0;
                        return;
                }
            }
        }
        #endregion

        #region WSPoint

        /// <summary>
        /// Position in 16-bit drawing units; ToPoint and the Point constructor convert through
        /// cCoordFactor.
        /// </summary>
        public struct WSPoint
        {
            public static readonly WSPoint Zero = new WSPoint(0, 0);
            public Int16 X;
            public Int16 Y;

            #region ToPoint

            /// <summary>
            /// Divides by cCoordFactor and rounds half away from zero: 10.0 becomes 10.583 and then
            /// 11, and -10.0 becomes -11.
            /// </summary>
            public WSPoint(Point Position)
            {
                X = ToInt16(Position.X / cCoordFactor);
                Y = ToInt16(Position.Y / cCoordFactor);
            }

            public Point ToPoint()
            {
                return new Point(X * cCoordFactor, Y * cCoordFactor);
            }

            /// <summary>
            /// Adds the offset in int before scaling, so unlike Absolute the sum does not wrap at
            /// the Int16 limits.
            /// </summary>
            public Point ToPoint(WSPoint abspos)
            {
                return new Point((abspos.X + X) * cCoordFactor, (abspos.Y + Y) * cCoordFactor);
            }

            #endregion

            #region Operators

            public static bool operator ==(WSPoint P1, WSPoint P2)
            {
                return P1.X == P2.X && P1.Y == P2.Y;
            }

            public static bool operator !=(WSPoint P1, WSPoint P2)
            {
                return !(P1.X == P2.X && P1.Y == P2.Y);
            }

            public override bool Equals(object P1)
            {
                return (P1 is WSPoint) ? (this == (WSPoint)P1) : false;
            }

            public override int GetHashCode()
            {
                return base.GetHashCode();
            }

            #endregion

            #region Constructors
            public WSPoint(Int16 pX, Int16 pY)
            {
                X = pX;
                Y = pY;
            }

            public WSPoint(string point)
            {
                WSPoint P = Parse(point);
                X = P.X;
                Y = P.Y;
            }

            #endregion

            /// <summary>
            /// Reads two Int16 values at pos and pos + 2 in BitConverter byte order.
            /// </summary>
            public WSPoint(ref byte[] bytes, int pos)
            {
                X = BitConverter.ToInt16(bytes, pos);
                Y = BitConverter.ToInt16(bytes, pos + 2);
            }

            /// <summary>
            /// Writes X and Y low byte first; a negative X such as -2 gives bytes FE FF, which the
            /// reading constructor turns back into -2 on little-endian systems.
            /// </summary>
            public void Write(ref byte[] bytes, int pos)
            {
                bytes[pos] = (byte)(X & 0xFF);
                bytes[pos + 1] = (byte)((X & 0xFF00) >> 8);

                bytes[pos + 2] = (byte)(Y & 0xFF);
                bytes[pos + 3] = (byte)((Y & 0xFF00) >> 8);
            }

            /// <summary>
            /// The Int16 cast wraps in the default unchecked context: 30000 + 10000 becomes -25536.
            /// </summary>
            public WSPoint Absolute(WSPoint abspos)
            {
                return new WSPoint((Int16)(abspos.X + X), (Int16)(abspos.Y + Y));
            }

            /// <summary>
            /// Inverse of Absolute: p.Absolute(a).Relative(a) equals p while no wrap occurs.
            /// </summary>
            public WSPoint Relative(WSPoint abspos)
            {
                return new WSPoint((Int16)(X - abspos.X), (Int16)(Y - abspos.Y));
            }

            /// <summary>
            /// Inclusive box test that accepts the corners in any order: with corners (10,0) and
            /// (0,10), the point (5,5) is in range, and so is (10,10).
            /// </summary>
            public bool IsInRange(WSPoint Pos1, WSPoint Pos2)
            {
                if (Pos1.X > Pos2.X)
                {
                    if (Pos1.Y > Pos2.Y)
                        return X <= Pos1.X && X >= Pos2.X && Y <= Pos1.Y && Y >= Pos2.Y;
                    else
                        return X <= Pos1.X && X >= Pos2.X && Y >= Pos1.Y && Y <= Pos2.Y;
                }
                else
                {
                    if (Pos1.Y > Pos2.Y)
                        return X >= Pos1.X && X <= Pos2.X && Y <= Pos1.Y && Y >= Pos2.Y;
                    else
                        return X >= Pos1.X && X <= Pos2.X && Y >= Pos1.Y && Y <= Pos2.Y;
                }
            }

            /// <summary>
            /// "X; Y" is what Parse reads back, since Int16.TryParse accepts the leading space.
            /// </summary>
            public override string ToString()
            {
                return X.ToString() + "; " + Y.ToString();
            }

            /// <summary>
            /// Needs exactly two parts separated by ';'; null or any other count gives (0, 0), and
            /// a part that fails to parse becomes 0.
            /// </summary>
            public static WSPoint Parse(string point)
            {
                if (point != null)
                {
                    string[] XY = point.Split(";".ToCharArray());
                    if (XY.GetUpperBound(0) == 1)
                    {
                        Int16 X = 0, Y = 0;
                        Int16.TryParse(XY[0], out X);
                        Int16.TryParse(XY[1], out Y);
                        return new WSPoint(X, Y);
                    }
                }
                return new WSPoint(0, 0);
            }

            // Don't remove extra intersection calculations as they can be turned into one or more standard functions!

            public bool IntersectAndPoint(WSPoint P1, WSPoint P2, WSPoint P3, WSPoint P4)
            {
                // Tests whether segments P1-P2 and P3-P4 cross and, if so, writes the crossing
                // point into this instance; called on a copy of a struct, the result stays in the
                // copy.
                int Ax = P1.X;
                int Ay = P1.Y;

                int Bx = P2.X;
                int By = P2.Y;

                int Cx = P3.X;
                int Cy = P3.Y;

                int Dx = P4.X;
                int Dy = P4.Y;

                // a1*x + b1*y + c1 = 0 is the line through P1 and P2; r3 and r4 place P3 and P4 on
                // its sides.
                int a1 = By - Ay;
                int b1 = Ax - Bx;
                int c1 = Bx * Ay - Ax * By;
                int r3 = a1 * Cx + b1 * Cy + c1;
                int r4 = a1 * Dx + b1 * Dy + c1;
                // SAME_SIGNS is false if either value is 0, so an endpoint lying on the other line
                // still counts as a crossing.
                if (SAME_SIGNS(r3, r4))
                    return false;

                int a2 = Dy - Cy;
                int b2 = Cx - Dx;
                int c2 = Dx * Cy - Cx * Dy;
                int r1 = a2 * Ax + b2 * Ay + c2;
                int r2 = a2 * Bx + b2 * By + c2;
                if (SAME_SIGNS(r1, r2))
                    return false;

                // Zero for parallel or collinear segments, which are therefore reported as not
                // crossing even when they overlap.
                int denom = a1 * b2 - a2 * b1;
                if (denom == 0)
                    return false;

                // Cramer's rule with integer division truncating toward zero; for (0,0)-(10,10)
                // and (0,10)-(10,0), denom = -200 and X = -1000 / -200 = 5, Y = 5.
                X = (Int16)((b1 * c2 - b2 * c1) / denom);
                Y = (Int16)((a2 * c1 - a1 * c2) / denom);

                return true;
            }

            /// <summary>
            /// Same test as IntersectAndPoint, returning only whether the segments cross.
            /// </summary>
            public static bool Intersect(WSPoint P1, WSPoint P2, WSPoint P3, WSPoint P4)
            {
                int Ax = P1.X;
                int Ay = P1.Y;

                int Bx = P2.X;
                int By = P2.Y;

                int Cx = P3.X;
                int Cy = P3.Y;

                int Dx = P4.X;
                int Dy = P4.Y;

                int a1 = By - Ay;
                int b1 = Ax - Bx;
                int c1 = Bx * Ay - Ax * By;

                int r3 = a1 * Cx + b1 * Cy + c1;
                int r4 = a1 * Dx + b1 * Dy + c1;
                if (SAME_SIGNS(r3, r4))
                    return false;

                int a2 = Dy - Cy;
                int b2 = Cx - Dx;
                int c2 = Dx * Cy - Cx * Dy;

                int r1 = a2 * Ax + b2 * Ay + c2;
                int r2 = a2 * Bx + b2 * By + c2;
                if (SAME_SIGNS(r1, r2))
                    return false;

                int denom = a1 * b2 - a2 * b1;
                if (denom == 0)
                    return false;

                return true;
            }

            /// <summary>
            /// Requires exact integer collinearity and then the inclusive box check; (5,5) lies on
            /// (0,0)-(10,10) because 10*5 - 10*5 + 0 = 0.
            /// </summary>
            public bool IsOnLine(WSPoint P1, WSPoint P2)
            {
                int a1 = P1.X;
                int b1 = P1.Y;

                int a2 = P2.X;
                int b2 = P2.Y;

                int p1 = X;
                int p2 = Y;

                int lineA = b2 - b1;
                int lineB = a1 - a2;
                int lineC = a2 * b1 - a1 * b2;
                if (lineA * p1 + lineB * p2 + lineC != 0)
                    return false;

                return IsInRange(P1, P2);
            }

            /// <summary>
            /// Y in the upper 16 bits plus X, so (3,2) gives 131075; for X &gt;= 0, ordering by
            /// this value orders by Y, then by X.
            /// </summary>
            public int ToLinear()
            {
                return (Y << 16) + X;
            }

            /// <summary>
            /// Quarter turn about RotationPoint: about (0,0), (10,0) becomes (0,-10).
            /// </summary>
            public WSPoint Rotate(WSPoint RotationPoint)
            {
                return new WSPoint((Int16)((Y - RotationPoint.Y + RotationPoint.X)),
                                      (Int16)((RotationPoint.Y - X + RotationPoint.X)));
            }

            /// <summary>
            /// Mirrors Y about FlipPoint.Y and keeps X; Y = 3 about 10 becomes 17.
            /// </summary>
            public WSPoint FlipX(WSPoint FlipPoint)
            {
                return new WSPoint(X,
                                      (Int16)(FlipPoint.Y - (Y - FlipPoint.Y)));
            }

            /// <summary>
            /// Mirrors X about FlipPoint.X and keeps Y.
            /// </summary>
            public WSPoint FlipY(WSPoint FlipPoint)
            {
                return new WSPoint((Int16)(FlipPoint.X - (X - FlipPoint.X)), Y);
            }

            /// <summary>
            /// Zero counts as neither sign, so a pair with a zero is never the same sign.
            /// </summary>
            private static bool SAME_SIGNS(int a, int b)
            {
                if (a > 0 && b > 0)
                    return true;
                if (a < 0 && b < 0)
                    return true;
                return false;
            }

            /// <summary>
            /// Rounds half away from zero before the Int16 cast, which truncates toward zero.
            /// </summary>
            private static Int16 ToInt16(double d)
            {
                if (d < 0)
                    return (Int16)(d - 0.5);
                else
                    return (Int16)(d + 0.5);
            }
        }
        #endregion

        #region Abstract
        /// <summary>
        /// Writes the object to a BinaryWriter
        /// </summary>
        public abstract void Write(BinaryWriter writer);
        /// <summary>
        /// Writes the object as a subpart to a BinaryWriter
        /// </summary>
        public abstract void WriteSubPart(BinaryWriter writer);
        /// <summary>
        /// Renders the object to a list of FrameworkElements
        /// </summary>
        public abstract void RenderTo(IList List);
        /// <summary>
        /// The number of bytes needed to write the object
        /// </summary>
        public abstract int Length { get; }

        #endregion

        #region Properties

        /// <summary>
        /// Static, so it applies to every object. Besides resetting MonochromeBrush, it makes
        /// LineStyle scale dashes by PrinterResolution.
        /// </summary>
        protected static bool RenderBlack
        {
            get
            {
                return m_RenderBlack;
            }
            set
            {
                m_RenderBlack = value;
                if (m_RenderBlack)
                    MonochromeBrush = Brushes.Black;
            }
        }

        protected static bool DoHighlight
        {
            get
            {
                return m_DoHighlight;
            }
            // With the default palette the Background entry is Transparent (ARGB 00,FF,FF,FF), so
            // the inverted brush is opaque black; the entry must be a SolidColorBrush for the cast
            // to succeed.
            set
            {
                m_DoHighlight = value;
                if (m_DoHighlight)
                {
                    Color c = (Colors[(int)WSDataObject.ColorType.Background] as SolidColorBrush).Color;
                    MonochromeBrush = new SolidColorBrush(System.Windows.Media.Color.FromArgb(255, (byte)(255 - c.R), (byte)(255 - c.G), (byte)(255 - c.B)));
                }
            }
        }

        public static Brush[] SystemColors { get { return Colors; } }

        /// <summary>
        /// Gets the Viewport spanned by MinPoint and MaxPoint.
        /// </summary>
        protected static Rect ViewPort
        {
            get
            {
                // Rect(Point, Point) spans both points in any order, so after ResetViewport this
                // is the square from (0,0) to (10000,10000).
                return new Rect(MinPoint, MaxPoint);
            }
        }
        #endregion

        #region Public Properties
        /// <summary>
        /// The color index for the WSDataObject.
        /// </summary>
        public ColorType Color { get; set; }

        /// <summary>
        /// The position of WSDataObject.
        /// </summary>
        public WSPoint Position { get; set; }

        /// <summary>
        /// The position of the object offset by its zero point.
        /// </summary>
        public WSPoint AbsolutePosition
        {
            // Position plus Zero, using WSPoint.Absolute with its Int16 wrap.
            get
            {
                return Position.Absolute(Zero);
            }
        }

        /// <summary>
        /// The parent of the instance.
        /// </summary>
        public WSDataObject Parent
        {
            get;
            // In this code only the nested list classes assign it, on add, insert, remove and
            // clear.
            protected set;
        }
        #endregion

        #region Protected Methods
        /// <summary>
        /// Unknown codes give 500, the same fallback SetEncodeMode uses.
        /// </summary>
        protected ushort GetVersionId(VersionCode v)
        {
            switch (v)
            {
                case VersionCode.V300:
                    return 300;
                case VersionCode.V310:
                    return 310;
                case VersionCode.V500:
                    return 500;
                case VersionCode.V531:
                    return 531;
                case VersionCode.V550:
                    return 550;
                default:
                    return 500;
            }
        }

        /// <summary>
        /// Sets the layout in which pins are read and written from a file header's version code;
        /// unknown codes are taken as V500, as in GetVersionId.
        /// </summary>
        protected internal static void SetEncodeMode(VersionCode v)
        {
            // Enum.IsDefined rejects any value not named in VersionCode; 0, for example, is stored
            // as V500.
            EncodeMode = Enum.IsDefined(typeof(VersionCode), v) ? v : VersionCode.V500;
        }
        #endregion

        #region Statics

        /// <summary>
        /// Restores the starting bounds of MinPoint and MaxPoint; the next points added then define
        /// the viewport alone.
        /// </summary>
        protected static void ResetViewport()
        {
            MinPoint = new Point(10000, 10000);
            MaxPoint = new Point(0, 0);
        }

        #region ByteComparer
        /// <summary>
        /// Orders by length first, so [9] sorts before [0,0], then byte by byte; only the sign of
        /// the result carries meaning.
        /// </summary>
        static class ByteComparer
        {
            public static int Compare(byte[] a, byte[] b)
            {
                int length = a.Length;
                if (length < b.Length)
                    return -1;
                if (length > b.Length)
                    return 1;

                int retVal;
                for (int pos = 0; pos < length; pos++)
                {
                    if ((retVal = a[pos].CompareTo(b[pos])) != 0)
                        return retVal;
                }

                return 0;
            }
        }
        #endregion

        /// <summary>
        /// These members hide rather than override the List methods, so Parent is updated only when
        /// they are called through a WSDataObjectList reference, not through
        /// List&lt;WSDataObject&gt; or IList.
        /// </summary>
        public class WSDataObjectList : List<WSDataObject>
        {
            WSDataObject Parent;

            public WSDataObjectList(WSDataObject parent)
            {
                Parent = parent;
            }
            #region Add
            /// <summary>
            /// A null item is ignored without error.
            /// </summary>
            public new void Add(WSDataObject item)
            {
                if (item != null)
                {
                    base.Add(item);
                    item.Parent = Parent;
                }
            }

            public new void Insert(int index, WSDataObject item)
            {
                if (item != null)
                {
                    base.Insert(index, item);
                    item.Parent = Parent;
                }
            }

            /// <summary>
            /// A null collection is ignored.
            /// </summary>
            public new void AddRange(IEnumerable<WSDataObject> items)
            {
                if (items != null)
                {
                    foreach (WSDataObject item in items)
                    {
                        base.Add(item);
                        item.Parent = Parent;
                    }
                }
            }
            #endregion
            #region Remove
            /// <summary>
            /// Parent is cleared even if the item was not in the list.
            /// </summary>
            public new void Remove(WSDataObject item)
            {
                if (item != null)
                {
                    base.Remove(item);
                    item.Parent = null;
                }
            }

            /// <summary>
            /// Detaches each item before the list empties, while the items can still be enumerated.
            /// </summary>
            public new void Clear()
            {
                foreach (WSDataObject item in this)
                {
                    item.Parent = null;
                }
                base.Clear();
            }
            #endregion

            /// <summary>
            /// Serializes every item except WSText records, ordered by ToLinear, so neither text
            /// records nor list order affect the bytes; OrderBy is stable, so items with equal keys
            /// keep their list order.
            /// </summary>
            public byte[] GetArray()
            {
                MemoryStream m_Stream = new MemoryStream();
                BinaryWriter m_Writer = new BinaryWriter(m_Stream);

                foreach (WSDataObject item in this.Where(x => !(x is WSText)).OrderBy(x => x.Position.ToLinear()))
                {
                    item.Write(m_Writer);
                }
                m_Writer.Flush();

                return m_Stream.ToArray();
            }

            /// <summary>
            /// Compares this list's serialized bytes with a given array, using ByteComparer's
            /// length-first rule.
            /// </summary>
            public int Compare(byte[] array)
            {
                return ByteComparer.Compare(GetArray(), array);
            }
        }

        #region Interfaces

        #region IChangeable
        /// <summary>
        /// Member signatures match WSPoint.Rotate, FlipX and FlipY, which do the arithmetic for a
        /// single point.
        /// </summary>
        public interface IChangeable
        {
            void Rotate(WSPoint RotationPoint);
            void FlipX(WSPoint FlipPoint);
            void FlipY(WSPoint FlipPoint);
        }
        #endregion
        #region ICombineable

        public interface ICombineable
        {
            WSDataObject ToSubPart(WSPoint abspos);
        }
        #endregion
        #region IMeasurePartBorder

        public interface IMeasurePartBorder
        {
            /// <summary>
            /// minpos and maxpos are passed by ref, so an implementer can widen bounds that the
            /// caller carries across several objects.
            /// </summary>
            void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos);
            void MoveReference(WSPoint delta);
        }
        #endregion
        #region ISelectable

        public interface ISelectable
        {
            bool Selected { get; set; }
            bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode);
            bool IsSelected(WSPoint Pos1);
            void Move(WSPoint delta);
        }

        public interface ISelectionSource
        {
            IEnumerable<WSDataObject.ISelectable> GetSelectionSource();

            bool Insert(WSDataObject.ISelectable Obj);
            bool Delete(WSDataObject.ISelectable Obj);
            bool Contains(WSDataObject.ISelectable Obj);
            int Insert(IEnumerable<WSDataObject.ISelectable> List);
            int Delete(IEnumerable<WSDataObject.ISelectable> List);
        }
        #endregion
        #region ISplitable

        /// <summary>
        /// Adds ToMainPart to the border measurement of IMeasurePartBorder.
        /// </summary>
        public interface ISplitable : IMeasurePartBorder
        {
            WSDataObject ToMainPart();
        }
        #endregion
        #region IStyleable

        public interface IStyleable
        {
            byte Thickness { get; set; }
            byte Style { get; set; }
        }
        #endregion
        #endregion
        #region Object creation

        /// <summary>
        /// Creates a WSSmallPart object from the first part record found in the stream.
        /// </summary>
        public static WSSmallPart CreateSmallParts(Stream Str)
        {
            // Scans records until it finds a part: each 4-byte header gives the type in its low
            // byte and the record size, header included, in bytes 2 and 3, and other records are
            // skipped by seeking size - 4 bytes, so the stream must support Seek. A size below 8,
            // a type byte of 0 or a short read ends the scan with null.
            byte[] header = new byte[4];
            while (true)
            {
                if (Str.Read(header, 0, 4) == 4)
                {
                    UInt16 size = BitConverter.ToUInt16(header, 2);
                    UInt16 desc = BitConverter.ToUInt16(header, 0);

                    if (size < 8)
                        return null;

                    switch ((byte)(desc & 0xFF))
                    {
                        case 0:
                            return null;
                        case (byte)ObjectType.Part:
                            return new WSSmallPart(desc, size, Str);
                        default:
                            Str.Seek(size - 4, SeekOrigin.Current);
                            break;
                    }
                }
                else
                    break;
            }
            return null;
        }

        /// <summary>
        /// Creates a WSPart object from the first part record found in the stream.
        /// </summary>
        public static WSPart CreateParts(Stream Str)
        {
            // Same scan as CreateSmallParts, except that the size check applies only to skipped
            // records, so a part record is handed to WSPart whatever its size.
            byte[] header = new byte[4];
            while (true)
            {
                if (Str.Read(header, 0, 4) == 4)
                {
                    UInt16 size = BitConverter.ToUInt16(header, 2);
                    UInt16 desc = BitConverter.ToUInt16(header, 0);

                    switch ((byte)(desc & 0xFF))
                    {
                        case 0:
                            return null;
                        case (byte)ObjectType.Part:
                            return new WSPart(desc, size, Str);
                        default:
                            if (size < 8)
                                return null;
                            Str.Seek(size - 4, SeekOrigin.Current);
                            break;
                    }
                }
                else
                    break;
            }
            return null;
        }

        /// <summary>
        /// Creates a WSDataObject object based on the type specified in the stream.
        /// </summary>
        public static WSDataObject Create(Stream Str)
        {
            // Reads exactly one record without scanning; when the size is below 8, null is
            // returned after the 4 header bytes have been consumed. Each constructor gets the
            // descriptor, the size and the stream positioned just after the header.
            byte[] header = new byte[4];
            if (Str.Read(header, 0, 4) == 4)
            {
                UInt16 size = BitConverter.ToUInt16(header, 2);
                UInt16 desc = BitConverter.ToUInt16(header, 0);

                if (size < 8)
                    return null;

                switch ((ObjectType)(byte)(desc & 0xFF))
                {
                    case ObjectType.FreeText:
                        return new WSFreeText(desc, size, Str);
                    case ObjectType.Rectangle:
                        return new WSRect(desc, size, Str);
                    case ObjectType.Bus:
                        return new WSBus(desc, size, Str);
                    case ObjectType.FilledRect:
                        return new WSFilledRect(desc, size, Str);
                    case ObjectType.Text:
                        return new WSText(desc, size, Str);
                    case ObjectType.WireText:
                        return new WSWireText(desc, size, Str);
                    case ObjectType.Line:
                        return new WSLine(desc, size, Str);
                    case ObjectType.Wire:
                        return new WSWire(desc, size, Str);
                    case ObjectType.Dot:
                        return new WSDot(desc, size, Str);
                    case ObjectType.Part:
                        return new WSPart(desc, size, Str);
                    case ObjectType.Circle:
                        return new WSCircle(desc, size, Str);
                    case ObjectType.Arc:
                        return new WSArc(desc, size, Str);
                    case ObjectType.Ellipse:
                        return new WSEllipsis(desc, size, Str);
                    case ObjectType.HalfCircle:
                        return new WSHalfCircle(desc, size, Str);
                    case ObjectType.QuarterCircle:
                        return new WSQuarterCircle(desc, size, Str);
                    case ObjectType.AOKRect:
                        return new WSAOKRect(desc, size, Str);
                    case ObjectType.Image:
                        return new WSImage(desc, size, Str);
                    case 0:
                        return null;
                    default:
                        return new WSUnknown(desc, size, Str);
                }
            }
            return null;
        }

        public static WSDataObject Create(ref byte[] bytes, ref int pos)
        {
            // The type byte is read at pos without advancing it; each constructor moves pos
            // through the ref parameter, and pos must be inside the array.
            byte desc = bytes[pos];

            switch ((ObjectType)desc)
            {
                case ObjectType.FreeText:
                    return new WSFreeText(ref bytes, ref pos);
                case ObjectType.Rectangle:
                    return new WSRect(ref bytes, ref pos);
                case ObjectType.Bus:
                    return new WSBus(ref bytes, ref pos);
                case ObjectType.FilledRect:
                    return new WSFilledRect(ref bytes, ref pos);
                case ObjectType.Text:
                    return new WSText(ref bytes, ref pos);
                case ObjectType.WireText:
                    return new WSWireText(ref bytes, ref pos);
                case ObjectType.Line:
                    return new WSLine(ref bytes, ref pos);
                case ObjectType.Wire:
                    return new WSWire(ref bytes, ref pos);
                case ObjectType.Dot:
                    return new WSDot(ref bytes, ref pos);
                case ObjectType.Part:
                    return new WSPart(ref bytes, ref pos);
                case ObjectType.Circle:
                    return new WSCircle(ref bytes, ref pos);
                case ObjectType.Arc:
                    return new WSArc(ref bytes, ref pos);
                case ObjectType.Ellipse:
                    return new WSEllipsis(ref bytes, ref pos);
                case ObjectType.HalfCircle:
                    return new WSHalfCircle(ref bytes, ref pos);
                case ObjectType.QuarterCircle:
                    return new WSQuarterCircle(ref bytes, ref pos);
                case ObjectType.AOKRect:
                    return new WSAOKRect(ref bytes, ref pos);
                case ObjectType.Image:
                    return new WSImage(ref bytes, ref pos);
                case 0:
                    return null;
                default:
                    // A WSUnknown that consumed no bytes yields null, the same result as a type
                    // byte of 0.
                    int before = pos;
                    WSUnknown w = new WSUnknown(ref bytes, ref pos);
                    return before == pos ? null : w;
            }
        }
        #endregion

        #region Buffer Helpers
        /// <summary>
        /// Finds the position of the specified marker in the buffer starting at the specified position.
        /// </summary>
        protected static int FindByte(ref byte[] buffer, byte b, int start)
        {
            // Index of the first match at or after start, or -1; a start past the end also gives
            // -1.
            for (int i = start; i <= buffer.GetUpperBound(0); i++)
            {
                if (buffer[i] == b)
                    return i;
            }
            return -1;
        }

        /// <summary>
        /// Finds the position of the first null byte between start and stop; returns start if there is none.
        /// </summary>
        protected static int FindNull(ref byte[] buffer, int start, int stop)
        {
            // stop is inclusive and must be inside the array; without a zero byte the result is
            // start, the same as a zero at start.
            for (int i = start; i <= stop; i++)
            {
                if (buffer[i] == 0)
                    return i;
            }
            return start;
        }

        /// <summary>
        /// Compares two byte buffers
        /// </summary>
        protected static int Compare(ref byte[] Arr1, int pos1, ref byte[] Arr2, int pos2, int len)
        {
            // Returns the offset of the first differing byte, or -1 if all len bytes match, unlike
            // ByteComparer, which returns a sign.
            for (int i = 0; i < len; i++)
            {
                if (Arr1[pos1 + i] != Arr2[pos2 + i])
                    return i;
            }
            return -1;
        }

        protected static void WriteBytes(ref byte[] Arr, int pos, int len)
        {
            for (int i = 0; i < len; i++)
            {
            }
        }

        #endregion
        #endregion

        #region Rendering
        /// <summary>
        /// Collects into a fresh list whatever RenderTo adds.
        /// </summary>
        public virtual List<FrameworkElement> Render()
        {
            List<FrameworkElement> retVal = new List<FrameworkElement>();
            RenderTo(retVal);
            return retVal;
        }

        public List<FrameworkElement> Highlight()
        {
            // DoHighlight is static, so the flag is set only for the length of this Render call;
            // clearing it leaves MonochromeBrush as the setter left it.
            DoHighlight = true;
            List<FrameworkElement> retVal = Render();
            DoHighlight = false;
            return retVal;
        }

        /// <summary>
        /// Style 0 and any style above 7 leave StrokeDashArray as it was. WPF measures dash lengths
        /// in multiples of StrokeThickness, so the screen patterns scale with line width.
        /// </summary>
        protected void LineStyle(Shape Obj, byte Style)
        {
            if (!RenderBlack)
            {
                switch (Style)
                {
                    case 0:
                        break;
                    case 1:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(8);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 2:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(5);
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(1);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 3:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(3);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 4:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(4);
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 5:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(4);
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(1);
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(1);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 6:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(2);
                        Obj.StrokeDashArray.Add(2);
                        break;
                    case 7:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(1);
                        Obj.StrokeDashArray.Add(2);
                        break;
                }
            }
            else
            {
                // Printing patterns are the screen patterns times PrinterResolution; style 2 at
                // the default of 10 gives 50, 20, 10, 20.
                switch (Style)
                {
                    case 0:
                        break;
                    case 1:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(8 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 2:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(5 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(1 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 3:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(3 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 4:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(4 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 5:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(4 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(1 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(1 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 6:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                    case 7:
                        Obj.StrokeDashArray = new DoubleCollection();
                        Obj.StrokeDashArray.Add(1 * PrinterResolution);
                        Obj.StrokeDashArray.Add(2 * PrinterResolution);
                        break;
                }
            }
        }

        /// <summary>
        /// LineStyle for shapes drawn outside the objects, such as the editor's previews.
        /// </summary>
        internal static void SetLineStyle(Shape Obj, byte Style)
        {
            // LineStyle reads only static state and its arguments, so the new instance serves only
            // as a receiver.
            new WSRect().LineStyle(Obj, Style);
        }
        #endregion

        #region ToArray

        public byte[] ToArray()
        {
            // Writes the record into a memory buffer and flushes the writer before reading the
            // bytes out.
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter m_Writer = new BinaryWriter(m_Stream);

            Write(m_Writer);

            m_Writer.Flush();
            byte[] retVal = m_Stream.ToArray();
            m_Writer.Dispose();

            return retVal;
        }
        #endregion

        #region WSPinList
        /// <summary>
        /// Represents a list with WSObjects
        /// </summary>
        public class WSPinList : List<WSPin>
        {
            /// <summary>
            /// Mirrors WSDataObjectList for WSPin items, with the same hiding of List methods and
            /// the same Parent updates.
            /// </summary>
            WSDataObject Parent;

            public WSPinList(WSDataObject parent)
            {
                Parent = parent;
            }
            #region Add
            public new void Add(WSPin item)
            {
                if (item != null)
                {
                    base.Add(item);
                    item.Parent = Parent;
                }
            }

            public new void Insert(int index, WSPin item)
            {
                if (item != null)
                {
                    base.Insert(index, item);
                    item.Parent = Parent;
                }
            }

            public new void AddRange(IEnumerable<WSPin> items)
            {
                if (items != null)
                {
                    foreach (WSPin item in items)
                    {
                        base.Add(item);
                        item.Parent = Parent;
                    }
                }
            }
            #endregion
            #region Remove
            public new void Remove(WSPin item)
            {
                if (item != null)
                {
                    base.Remove(item);
                    item.Parent = null;
                }
            }

            public new void Clear()
            {
                foreach (WSPin item in this)
                {
                    item.Parent = null;
                }
                base.Clear();
            }
            #endregion
        }
        #endregion
    }
}
