using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Teldatra.CadLib
{
    /// <summary>
    /// Part (symbol) record, type 0x0F: sub-primitives, pins, a name text and an Id text, all placed
    /// relative to the part's Position.
    /// Record layout (offsets from the record start; the sub-part form has no size word):
    ///   0 type 0x0F, 1 byte kept as read, 2 UInt16 size, 4 Reserved1, 6 Position x,y,
    ///   10 Int16 kept as read, 12 name string, then Mode, Size x,y, Reference x,y, name-text
    ///   x,y, font size, padding, Int16 orientation (WSSymbolNameText), then the Id block: x,y,
    ///   Id string, font size, padding, Int16 orientation (WSSymbolIdText).
    /// The rest is this library's own definition, as the order and count of the lists are not
    /// given: Int16 count of sub-primitives followed by them in sub-part form, Int16 count of pins,
    /// Int16 flags (bit 0: pins in the long layout, bit 1: Id locked), then the pins. A record
    /// whose rest does not read so is kept as read after the Id block.
    /// </summary>
    public class WSPart : WSDataObject, WSDataObject.ISelectable, WSDataObject.IChangeable, WSDataObject.ISplitable, WSDataObject.ISelectionSource
    {
        private const short cLongPins = 0x01;
        private const short cIdLocked = 0x02;

        private byte m_Sub;
        private short m_Unknown10;
        // The bytes after the Id block of a record not in the layout below, or null.
        private byte[] m_Rest;

        public WSDataObjectList Children { get; private set; }
        public WSPinList Pins { get; private set; }
        public WSSymbolNameText Name { get; private set; }
        public WSSymbolIdText Id { get; private set; }
        public PartMode Mode { get; set; }
        public WSPoint Reference { get; set; }
        public WSPoint Size { get; set; }
        public bool IsIdLocked { get; set; }
        public bool Selected { get; set; }

        /// <summary>
        /// Setting the position moves the whole part with its contents.
        /// </summary>
        public new WSPoint Position
        {
            get { return base.Position; }
            set { Move(value.Relative(base.Position)); }
        }

        /// <summary>
        /// As for WSSmallPart: a name starting with "." (hidden or not), an empty name or an empty
        /// Id keeps the part out of the lists. Setting it adds or removes the leading ".".
        /// </summary>
        public bool IsListed
        {
            get { return !(Name.Value.Length == 0 || Name.Value.StartsWith(".") || Id.Value.Length == 0); }
            set
            {
                if (value)
                    Name.Value = Name.Value.TrimStart('.');
                else if (!Name.Value.StartsWith("."))
                    Name.Value = "." + Name.Value;
            }
        }

        #region Constructors
        private WSPart()
        {
            Children = new WSDataObjectList(this);
            Pins = new WSPinList(this);
        }

        /// <summary>
        /// Reads a part whose 4-byte record header has already been read from the stream.
        /// </summary>
        public WSPart(ushort sTyp, ushort sSize, Stream Str) : this()
        {
            byte[] record = new byte[sSize];
            record[0] = (byte)(sTyp & 0xFF);
            record[1] = (byte)(sTyp >> 8);
            record[2] = (byte)(sSize & 0xFF);
            record[3] = (byte)(sSize >> 8);
            if (Str.Read(record, 4, sSize - 4) == sSize - 4)
            {
                int pos = 0;
                Read(ref record, ref pos);
            }
        }

        /// <summary>
        /// Reads a part at pos (the type byte) and moves pos on by the stored record size.
        /// </summary>
        public WSPart(ref byte[] bytes, ref int pos) : this()
        {
            int start = pos;
            Read(ref bytes, ref pos);
            pos = start + BitConverter.ToUInt16(bytes, start + 2);
        }

        /// <summary>
        /// An empty part at position with an empty name and Id.
        /// </summary>
        public static WSPart CreateNew(WSPoint position)
        {
            WSPart Part = new WSPart();
            Part.SetPosition(position);
            Part.Name = new WSSymbolNameText(position, Part);
            Part.Id = new WSSymbolIdText(position, Part);
            Part.Mode = PartMode.Standard;
            return Part;
        }

        private void SetPosition(WSPoint position)
        {
            base.Position = position;
        }

        private void Read(ref byte[] bytes, ref int pos)
        {
            m_Sub = bytes[pos + 1];
            Reserved1 = BitConverter.ToInt16(bytes, pos + 4);
            SetPosition(new WSPoint(BitConverter.ToInt16(bytes, pos + 6), BitConverter.ToInt16(bytes, pos + 8)));
            m_Unknown10 = BitConverter.ToInt16(bytes, pos + 10);
            int end = pos + BitConverter.ToUInt16(bytes, pos + 2);
            pos += 12;

            Name = new WSSymbolNameText(Position, ref bytes, ref pos, this);
            Mode = (PartMode)BitConverter.ToInt16(bytes, pos);
            Size = new WSPoint(ref bytes, pos + 2);
            Reference = new WSPoint(ref bytes, pos + 6);
            pos += 18;
            Id = new WSSymbolIdText(Position, ref bytes, ref pos, this);
            // The Id text leaves pos before its font size, padding and orientation.
            pos += 4;

            // Records written by others may end here or go on in another layout: unless the lists
            // fill the record exactly, the bytes after the Id block are kept as read and written
            // back unchanged.
            int lists = pos;
            bool read;
            try { read = ReadLists(ref bytes, ref pos, end) && pos == end; }
            catch (SystemException) { read = false; }
            if (!read)
            {
                Children.Clear();
                Pins.Clear();
                IsIdLocked = false;
                m_Rest = new byte[Math.Max(end - lists, 0)];
                Buffer.BlockCopy(bytes, lists, m_Rest, 0, m_Rest.Length);
                pos = end;
            }
        }

        private bool ReadLists(ref byte[] bytes, ref int pos, int end)
        {
            if (pos + 2 > end)
                return false;
            int count = BitConverter.ToInt16(bytes, pos);
            pos += 2;
            for (int i = 0; i < count && pos < end; i++)
            {
                WSDataObject Obj = CreateSubPart(Position, ref bytes, ref pos);
                if (Obj == null)
                    return false;
                Children.Add(Obj);
            }

            if (pos + 4 > end)
                return false;
            count = BitConverter.ToInt16(bytes, pos);
            short flags = BitConverter.ToInt16(bytes, pos + 2);
            IsIdLocked = (flags & cIdLocked) != 0;
            pos += 4;
            for (int i = 0; i < count && pos < end; i++)
                Pins.Add(new WSPin(Position, Size, ref bytes, ref pos, (flags & cLongPins) != 0));
            return true;
        }

        /// <summary>
        /// Reads one sub-primitive in sub-part form; null for a type that has no sub-part form.
        /// </summary>
        private static WSDataObject CreateSubPart(WSPoint abspos, ref byte[] bytes, ref int pos)
        {
            switch ((ObjectType)bytes[pos])
            {
                case ObjectType.Rectangle: return new WSRect(abspos, ref bytes, ref pos);
                case ObjectType.FilledRect: return new WSFilledRect(abspos, ref bytes, ref pos);
                case ObjectType.Circle: return new WSCircle(abspos, ref bytes, ref pos);
                case ObjectType.HalfCircle: return new WSHalfCircle(abspos, ref bytes, ref pos);
                case ObjectType.QuarterCircle: return new WSQuarterCircle(abspos, ref bytes, ref pos);
                case ObjectType.Ellipse: return new WSEllipsis(abspos, ref bytes, ref pos);
                case ObjectType.Arc: return new WSArc(abspos, ref bytes, ref pos);
                case ObjectType.Line: return new WSLine(abspos, ref bytes, ref pos);
                case ObjectType.Bus: return new WSBus(abspos, ref bytes, ref pos);
                case ObjectType.Text: return new WSText(abspos, ref bytes, ref pos);
                case ObjectType.FreeText: return new WSFreeText(abspos, ref bytes, ref pos);
                case ObjectType.Image: return new WSImage(abspos, ref bytes, ref pos);
                case ObjectType.AOKRect: return new WSAOKRect(abspos, ref bytes, ref pos);
                default: return null;
            }
        }
        #endregion

        /// <summary>
        /// Adds a pin in the short layout at position (relative to the part) with the number text;
        /// its texts take their side from where the pin sits on the part's border.
        /// </summary>
        internal WSPin AddPin(WSPoint position, string number)
        {
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(m_Stream);
            writer.Write(position.X);
            writer.Write(position.Y);
            if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
            {
                writer.Write((Int16)0);
                writer.Write((Int16)WSPin.PinMode.Bridge);
            }
            else
            {
                writer.Write((byte)0);
                writer.Write((byte)WSPin.PinMode.Bridge);
            }
            writer.Write((byte)WSPin.PinOrientation.Auto);
            writer.Write((byte)6);
            writer.Write(WSText.GetAuxBytes(number));
            writer.Write(WSText.GetAuxBytes(String.Empty));
            writer.Flush();
            byte[] PinBytes = m_Stream.ToArray();
            int pos = 0;
            WSPin Pin = new WSPin(Position, Size, ref PinBytes, ref pos, false);
            Pins.Add(Pin);
            return Pin;
        }

        #region Write
        public override int Length
        {
            get { return Body().Length + 4; }
        }

        public override void Write(BinaryWriter writer)
        {
            byte[] body = Body();
            writer.Write((byte)ObjectType.Part);
            writer.Write(m_Sub);
            writer.Write((UInt16)(body.Length + 4));
            writer.Write(body);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            // Parts are not nested in other parts.
            throw new NotSupportedException();
        }

        /// <summary>
        /// The record after type, sub byte and size.
        /// </summary>
        private byte[] Body()
        {
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter writer = new BinaryWriter(m_Stream);
            writer.Write(Reserved1);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(m_Unknown10);
            Name.WriteSubPart(writer, Mode, Size, Reference);
            Id.WriteSubPart(writer);

            // A part read in another layout and not given lists of its own keeps its bytes.
            if (m_Rest != null && Children.Count == 0 && Pins.Count == 0 && !IsIdLocked)
            {
                writer.Write(m_Rest);
                writer.Flush();
                return m_Stream.ToArray();
            }

            writer.Write((Int16)Children.Count);
            foreach (WSDataObject Obj in Children)
                Obj.WriteSubPart(writer);

            // Pins share one layout; a part with one long pin writes all pins long.
            bool longPins = Pins.Any(x => IsLongPin(x));
            if (longPins)
                Pins.ForEach(x => x.GetNewPins());
            writer.Write((Int16)Pins.Count);
            writer.Write((Int16)((longPins ? cLongPins : 0) | (IsIdLocked ? cIdLocked : 0)));
            foreach (WSPin Pin in Pins)
                Pin.WriteSubPart(writer);

            writer.Flush();
            return m_Stream.ToArray();
        }

        private static bool IsLongPin(WSPin Pin)
        {
            int l = Pin.Length - Pin.GetNumberText().Length - Pin.GetNameText().Length;
            if ((EncodeMode == VersionCode.V550) || (EncodeMode == VersionCode.V531))
                l -= 2;
            return l == 16;
        }
        #endregion

        #region Render
        public override void RenderTo(IList List)
        {
            foreach (WSDataObject Obj in Children)
                Obj.RenderTo(List);
            foreach (WSPin Pin in Pins)
                Pin.RenderTo(List);
            Name.RenderTo(List);
            Id.RenderTo(List);
        }
        #endregion

        #region Text parameters
        /// <summary>
        /// The first child text with this Id, the Silent flag aside (Text | Silent finds a Text), or
        /// null.
        /// </summary>
        public WSText GetTextParameter(TextParameters Parameter)
        {
            return Children.OfType<WSText>().FirstOrDefault(x => (x.Id & ~TextParameters.Silent) == (Parameter & ~TextParameters.Silent));
        }

        /// <summary>
        /// Adds a new, hidden child text with this Id.
        /// </summary>
        public WSText CreateTextParameter(TextParameters Parameter)
        {
            WSText Txt = new WSText(Position, String.Empty) { Id = Parameter, Visible = false };
            Children.Add(Txt);
            return Txt;
        }
        #endregion

        #region Size
        /// <summary>
        /// Sets Size to the border of the sub-primitives and pins and moves the part's origin to
        /// its top left corner; the contents stay where they are on the page.
        /// </summary>
        public void CalculateSize()
        {
            WSPoint minpos = new WSPoint(Int16.MaxValue, Int16.MaxValue);
            WSPoint maxpos = new WSPoint(Int16.MinValue, Int16.MinValue);
            foreach (IMeasurePartBorder Obj in Contents().OfType<IMeasurePartBorder>())
                Obj.MeasurePartBorder(WSPoint.Zero, ref minpos, ref maxpos);
            if (minpos.X > maxpos.X)
                return;
            MoveOrigin(minpos);
            Size = maxpos.Relative(minpos);
        }

        /// <summary>
        /// Moves the origin by delta and every content the other way, so nothing moves on the page.
        /// </summary>
        private void MoveOrigin(WSPoint delta)
        {
            SetPosition(Position.Absolute(delta));
            Reference = Reference.Relative(delta);
            foreach (IMeasurePartBorder Obj in Contents().OfType<IMeasurePartBorder>())
                Obj.MoveReference(delta);
            Name.MoveReference(delta);
            Id.MoveReference(delta);
        }

        private IEnumerable<WSDataObject> Contents()
        {
            return Children.Concat(Pins);
        }
        #endregion

        #region ISelectable
        public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
        {
            WSPoint a = AbsolutePosition;
            WSPoint b = a.Absolute(Size);
            bool Hit;
            if (Mode == SelectionMode.Select_Full)
                Hit = a.IsInRange(Pos1, Pos2) && b.IsInRange(Pos1, Pos2);
            else
                Hit = a.IsInRange(Pos1, Pos2) || b.IsInRange(Pos1, Pos2) || new WSPoint(a.X, b.Y).IsInRange(Pos1, Pos2) || new WSPoint(b.X, a.Y).IsInRange(Pos1, Pos2);
            if (Hit)
                Selected = true;
            return Hit;
        }

        public bool IsSelected(WSPoint Pos1)
        {
            if (Pos1.IsInRange(AbsolutePosition, AbsolutePosition.Absolute(Size)))
            {
                Selected = true;
                return true;
            }
            return false;
        }

        /// <summary>
        /// Moves the part with its contents; their positions relative to the part stay.
        /// </summary>
        public void Move(WSPoint delta)
        {
            SetPosition(Position.Absolute(delta));
            foreach (WSDataObject Obj in Contents().Concat(new WSDataObject[] { Name, Id }))
            {
                if (Obj is IMeasurePartBorder && Obj is ISelectable)
                {
                    ((IMeasurePartBorder)Obj).MoveReference(delta);
                    ((ISelectable)Obj).Move(delta);
                }
            }
        }
        #endregion

        #region IChangeable
        public void Rotate(WSPoint RotationPoint)
        {
            Change(RotationPoint, (x, p) => x.Rotate(p), (x, p) => x.Rotate(p));
        }

        public void FlipX(WSPoint FlipPoint)
        {
            Change(FlipPoint, (x, p) => x.FlipX(p), (x, p) => x.FlipX(p));
        }

        public void FlipY(WSPoint FlipPoint)
        {
            Change(FlipPoint, (x, p) => x.FlipY(p), (x, p) => x.FlipY(p));
        }

        /// <summary>
        /// Turns or mirrors every content about Point (on the page), then moves the origin to the
        /// top left corner of the turned box.
        /// </summary>
        private void Change(WSPoint Point, Action<IChangeable, WSPoint> Op, Func<WSPoint, WSPoint, WSPoint> PointOp)
        {
            WSPoint rel = Point.Relative(AbsolutePosition);
            foreach (IChangeable Obj in Contents().OfType<IChangeable>())
                Op(Obj, rel);
            Op(Name, rel);
            Op(Id, rel);
            Reference = PointOp(Reference, rel);
            WSPoint a = PointOp(WSPoint.Zero, rel);
            WSPoint b = PointOp(Size, rel);
            Size = new WSPoint((short)Math.Abs(a.X - b.X), (short)Math.Abs(a.Y - b.Y));
            MoveOrigin(new WSPoint(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y)));
        }
        #endregion

        #region ISplitable
        public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
        {
            WSPoint a = Position.Absolute(abspos);
            WSPoint b = a.Absolute(Size);
            minpos.X = Math.Min(minpos.X, a.X);
            minpos.Y = Math.Min(minpos.Y, a.Y);
            maxpos.X = Math.Max(maxpos.X, b.X);
            maxpos.Y = Math.Max(maxpos.Y, b.Y);
        }

        public void MoveReference(WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            SetPosition(Position.Relative(delta));
        }

        /// <summary>
        /// A copy of the part read back from its own bytes.
        /// </summary>
        public WSDataObject ToMainPart()
        {
            byte[] MyBytes = ToArray();
            int pos = 0;
            WSPart Copy = new WSPart(ref MyBytes, ref pos);
            Copy.Position = Copy.Position.Absolute(Zero);
            return Copy;
        }

        /// <summary>
        /// The sub-primitives and pins as objects of their own on the page.
        /// </summary>
        public IEnumerable<WSDataObject> Split()
        {
            return Contents().OfType<ISplitable>().Select(x => x.ToMainPart()).ToList();
        }
        #endregion

        #region ISelectionSource
        public IEnumerable<ISelectable> GetSelectionSource()
        {
            return Contents().Concat(new WSDataObject[] { Name, Id }).OfType<ISelectable>();
        }

        /// <summary>
        /// The object comes in the coordinates of its own reference (the page's for objects drawn
        /// while the part is edited); its reference is moved to the part, so it stays in place
        /// and is written relative to the part. Dots, parts and unknown records have no sub-part
        /// record, so they are refused and the part stays writable.
        /// </summary>
        public bool Insert(ISelectable Obj)
        {
            if (Obj is WSDot || Obj is WSPart || Obj is WSUnknown)
                return false;
            WSDataObject Item = Obj as WSDataObject;
            if (Item != null && Obj is IMeasurePartBorder)
                ((IMeasurePartBorder)Obj).MoveReference(AbsolutePosition.Relative(Item.AbsolutePosition.Relative(Item.Position)));
            if (Obj is WSPin)
                Pins.Add((WSPin)Obj);
            else
                Children.Add(Obj as WSDataObject);
            return Obj is WSDataObject;
        }

        public bool Delete(ISelectable Obj)
        {
            if (!Contains(Obj))
                return false;
            if (Obj is WSPin)
                Pins.Remove((WSPin)Obj);
            else
                Children.Remove((WSDataObject)Obj);
            return true;
        }

        public bool Contains(ISelectable Obj)
        {
            return Contents().Contains(Obj as WSDataObject);
        }

        public int Insert(IEnumerable<ISelectable> List)
        {
            return List.Count(x => Insert(x));
        }

        public int Delete(IEnumerable<ISelectable> List)
        {
            return List.ToList().Count(x => Delete(x));
        }
        #endregion
    }
}
