using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Windows;

namespace Teldatra.CadLib
{
    /// <summary>
    /// One page file: a 256-byte header followed by the records of its objects in main form.
    /// Header: 0x00 Int32 version code, 0x04 UInt16 size (low word), 0x12 UInt16 CRC, 0x14 UInt16
    /// size (high word), 0x52 Int16 page type. The page size at 0x54 (width) and 0x56 (height) is
    /// this library's own choice; zero there gives the default A3 landscape size. All other header
    /// bytes, and any bytes after the last record, are kept as read, so a page read and written
    /// back gives the same bytes.
    /// </summary>
    public class WSPage : WSDataObject, WSDataObject.ISelectionSource
    {
        public const int cHeaderSize = 256;
        private static readonly WSPoint cDefaultPageSize = new WSPoint(1680, 1190);

        /// <summary>
        /// Page types under the names of the editor.
        /// </summary>
        public enum WSPageType : short
        {
            Schematic = PageType.Electrical
        }

        private byte[] m_Header = new byte[cHeaderSize];
        private byte[] m_Tail = new byte[0];
        private WSPoint m_PageSize;

        public WSDataObjectList Children { get; private set; }

        /// <summary>
        /// File name of the page, e.g. "Plan.001".
        /// </summary>
        public string Name { get; set; }
        public PageUri Id { get; set; }
        public PageType Type { get; set; }

        public WSPoint WSPageSize
        {
            get { return m_PageSize == WSPoint.Zero ? cDefaultPageSize : m_PageSize; }
            set { m_PageSize = value; }
        }

        public VersionCode Version
        {
            get { return (VersionCode)BitConverter.ToUInt32(m_Header, 0); }
        }

        private WSPage()
        {
            Children = new WSDataObjectList(this);
            Name = String.Empty;
            Id = new PageUri(String.Empty);
        }

        #region Open
        public static WSPage Open(string path)
        {
            return Open(path, false);
        }

        /// <summary>
        /// With lockFile the file is opened for reading and writing and shared with no one while
        /// it is read; otherwise it is read while others may also write it.
        /// </summary>
        public static WSPage Open(string path, bool lockFile)
        {
            FileStream f = lockFile ? new FileStream(path, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                                    : new FileStream(path, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
            using (f)
            {
                return Open(f, Path.GetFileName(path));
            }
        }

        public static WSPage Open(Stream Str)
        {
            return Open(Str, String.Empty);
        }

        /// <summary>
        /// Reads a page from the stream; the Id comes from the extension of name (".001" gives
        /// page 1). Returns null when the stream is shorter than a header.
        /// </summary>
        public static WSPage Open(Stream Str, string name)
        {
            MemoryStream m = new MemoryStream();
            Str.CopyTo(m);
            WSPage Page = FromArray(m.ToArray());
            if (Page != null && !String.IsNullOrEmpty(name))
            {
                Page.Name = name;
                Page.Id = new PageUri(Path.GetExtension(name));
            }
            return Page;
        }

        private static WSPage FromArray(byte[] bytes)
        {
            if (bytes.Length < cHeaderSize)
                return null;
            WSPage Page = new WSPage();
            Buffer.BlockCopy(bytes, 0, Page.m_Header, 0, cHeaderSize);
            SetEncodeMode(Page.Version);
            Page.Type = (PageType)BitConverter.ToInt16(bytes, 0x52);
            Page.m_PageSize = new WSPoint(ref bytes, 0x54);

            int size = BitConverter.ToUInt16(bytes, 0x04) + (BitConverter.ToUInt16(bytes, 0x14) << 16);
            if (size < cHeaderSize || size > bytes.Length)
                size = bytes.Length;
            int pos = cHeaderSize;
            // A record of type 0, or one that cannot be read or has no length, ends the list.
            while (pos + 4 <= size)
            {
                int start = pos;
                WSDataObject Obj = Create(ref bytes, ref pos);
                if (Obj == null || pos <= start)
                {
                    pos = start;
                    break;
                }
                Page.Children.Add(Obj);
            }
            if (pos < size)
            {
                Page.m_Tail = new byte[size - pos];
                Buffer.BlockCopy(bytes, pos, Page.m_Tail, 0, size - pos);
            }
            return Page;
        }

        /// <summary>
        /// An empty electrical page of the default size.
        /// </summary>
        public static WSPage CreateNew()
        {
            WSPage Page = new WSPage();
            BitConverter.GetBytes((uint)VersionCode.V500).CopyTo(Page.m_Header, 0);
            Page.Type = PageType.Electrical;
            return Page;
        }

        /// <summary>
        /// An empty page with the header, type, size, name and Id of Template.
        /// </summary>
        public static WSPage CreateNew(WSPage Template)
        {
            WSPage Page = new WSPage();
            Page.m_Header = (byte[])Template.m_Header.Clone();
            Page.Type = Template.Type;
            Page.m_PageSize = Template.m_PageSize;
            Page.Name = Template.Name;
            Page.Id = Template.Id;
            return Page;
        }

        /// <summary>
        /// A copy with its own child list holding the same objects, which keep this page as parent.
        /// </summary>
        public WSPage ShallowCopy()
        {
            WSPage Page = (WSPage)MemberwiseClone();
            Page.m_Header = (byte[])m_Header.Clone();
            Page.Children = new WSDataObjectList(Page);
            ((List<WSDataObject>)Page.Children).AddRange(Children);
            return Page;
        }
        #endregion

        #region Save
        public void Save(string path)
        {
            File.WriteAllBytes(path, ToArray());
        }

        public void Save(Stream Str)
        {
            byte[] bytes = ToArray();
            Str.Write(bytes, 0, bytes.Length);
            // An existing file or zip entry written over ends with the page, not with its old tail.
            if (Str.CanSeek && Str.CanWrite)
                Str.SetLength(Str.Position);
        }

        public override int Length
        {
            get { return cHeaderSize + Body(Children).Length + m_Tail.Length; }
        }

        /// <summary>
        /// Writes the whole page file.
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            WritePage(writer, Children, m_Tail);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            throw new NotSupportedException();
        }

        /// <summary>
        /// A page file with this page's header holding only the given objects.
        /// </summary>
        public byte[] ToArray(IEnumerable<WSDataObject> Objects)
        {
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter m_Writer = new BinaryWriter(m_Stream);
            WritePage(m_Writer, Objects, new byte[0]);
            m_Writer.Flush();
            return m_Stream.ToArray();
        }

        private void WritePage(BinaryWriter writer, IEnumerable<WSDataObject> Objects, byte[] Tail)
        {
            // Pins are written in the layout of this page's version.
            SetEncodeMode(Version);
            byte[] body = Body(Objects);
            int size = cHeaderSize + body.Length + Tail.Length;
            byte[] header = (byte[])m_Header.Clone();
            BitConverter.GetBytes((UInt16)(size & 0xFFFF)).CopyTo(header, 0x04);
            BitConverter.GetBytes((UInt16)(size >> 16)).CopyTo(header, 0x14);
            BitConverter.GetBytes((Int16)Type).CopyTo(header, 0x52);
            m_PageSize.Write(ref header, 0x54);
            writer.Write(header);
            writer.Write(body);
            writer.Write(Tail);
        }

        private static byte[] Body(IEnumerable<WSDataObject> Objects)
        {
            MemoryStream m_Stream = new MemoryStream();
            BinaryWriter m_Writer = new BinaryWriter(m_Stream);
            foreach (WSDataObject Obj in Objects)
                Obj.Write(m_Writer);
            m_Writer.Flush();
            return m_Stream.ToArray();
        }

        /// <summary>
        /// CRC-32 of the whole page file, to tell whether the page has changed.
        /// </summary>
        public uint CalculateCRC32()
        {
            return Crc32.Crc32Algorithm.Compute(ToArray());
        }
        #endregion

        #region Render
        public override List<FrameworkElement> Render()
        {
            ResetViewport();
            return base.Render();
        }

        public override void RenderTo(IList List)
        {
            foreach (WSDataObject Obj in Children)
                Obj.RenderTo(List);
        }
        #endregion

        #region Texts and parts
        /// <summary>
        /// The texts with this Id on the page and inside its parts.
        /// </summary>
        public IEnumerable<WSText> GetWSTexts(TextParameters Parameter)
        {
            return Texts().Where(x => x.Id == Parameter);
        }

        /// <summary>
        /// Writes the value into every text with this Id, e.g. the page id ("12a") when printing.
        /// </summary>
        public void SetNumberedVariable(TextParameters Parameter, string Value)
        {
            foreach (WSText Txt in GetWSTexts(Parameter))
                Txt.Value = Value;
        }

        /// <summary>
        /// Renames the parts with Id OldId; parts with a locked Id keep theirs.
        /// </summary>
        public void ChangeId(string OldId, string NewId)
        {
            foreach (WSPart Part in Children.OfType<WSPart>().Where(x => !x.IsIdLocked && x.Id.Value == OldId))
                Part.Id.Value = NewId;
        }

        private IEnumerable<WSText> Texts()
        {
            return Children.OfType<WSText>().Concat(Children.OfType<WSPart>().SelectMany(x => x.Children.OfType<WSText>()));
        }

        /// <summary>
        /// Combines the page into one part whose origin is the top left corner of the drawing.
        /// Parts are taken apart into it with their pins; wires become lines (their ToSubPart is the
        /// line's), and dots and images have no sub-part form and are left out.
        /// </summary>
        public WSPart ToWSPart()
        {
            WSPoint minpos = new WSPoint(Int16.MaxValue, Int16.MaxValue);
            WSPoint maxpos = new WSPoint(Int16.MinValue, Int16.MinValue);
            foreach (IMeasurePartBorder Obj in Children.OfType<IMeasurePartBorder>())
                Obj.MeasurePartBorder(WSPoint.Zero, ref minpos, ref maxpos);
            if (minpos.X > maxpos.X)
                minpos = maxpos = WSPoint.Zero;

            WSPart Part = WSPart.CreateNew(minpos);
            Part.Size = maxpos.Relative(minpos);
            foreach (WSDataObject Obj in Children)
            {
                if (Obj is WSPart)
                {
                    WSPart Sub = (WSPart)Obj;
                    foreach (ISplitable Child in Sub.Children.OfType<ISplitable>())
                    {
                        ICombineable Main = Child.ToMainPart() as ICombineable;
                        if (Main != null)
                            Part.Children.Add(Main.ToSubPart(minpos));
                    }
                    foreach (WSPin Pin in Sub.Pins.ToList())
                    {
                        Sub.Pins.Remove(Pin);
                        Pin.MoveReference(minpos.Relative(Sub.AbsolutePosition));
                        Part.Pins.Add(Pin);
                    }
                }
                else if (Obj is ICombineable)
                    Part.Children.Add(((ICombineable)Obj).ToSubPart(minpos));
            }
            return Part;
        }
        #endregion

        #region Scripts
        /// <summary>
        /// Runs a script object on the page: each tag "&lt;%Name&gt;" in the page's texts, part
        /// names and Ids is replaced by the value of the object's property Name, and for a tag
        /// "&lt;%Name|argument&gt;" the object's method Name is called with a PropertyObject for
        /// the text's Value, which reads the tag and writes its replacement. The scripts and
        /// PropertyObject belong to the program, so both are reached by reflection. A tag the
        /// object does not know stays, and so do the tags after it in that text.
        /// </summary>
        public void Execute(object Script)
        {
            if (Script == null)
                return;
            IEnumerable<WSText> All = Texts().Concat(Children.OfType<WSPart>().SelectMany(x => new WSText[] { x.Name, x.Id }));
            foreach (WSText Txt in All.ToList())
                FillTags(Txt, Script);
        }

        private static void FillTags(WSText Txt, object Script)
        {
            Type ScriptType = Script.GetType();
            int start = 0;
            while (true)
            {
                string Value = Txt.Value;
                int p1 = Value.IndexOf("<%", start);
                if (p1 < 0)
                    return;
                int p2 = Value.IndexOf('>', p1);
                if (p2 < 0)
                    return;
                // With nested tags only the innermost counts: "<%a<%b>" has the tag "b".
                int p3 = Value.LastIndexOf("<%", p2);
                if (p3 > p1)
                    p1 = p3;
                string Member = Value.Substring(p1 + 2, p2 - p1 - 2).Split('|')[0];

                PropertyInfo Prop = ScriptType.GetProperties().FirstOrDefault(x => x.Name == Member && x.GetIndexParameters().Length == 0);
                if (Prop != null)
                {
                    string NewValue = Convert.ToString(Prop.GetValue(Script, null));
                    Txt.Value = Value.Substring(0, p1) + NewValue + Value.Substring(p2 + 1);
                    start = p1 + NewValue.Length;
                    continue;
                }

                MethodInfo Met = ScriptType.GetMethods().FirstOrDefault(x => x.Name == Member && x.GetParameters().Length == 1 && x.GetParameters()[0].ParameterType.Name == "PropertyObject");
                if (Met == null)
                    return;
                Type ArgType = Met.GetParameters()[0].ParameterType;
                object Arg = Activator.CreateInstance(ArgType);
                ArgType.GetProperty("Name").SetValue(Arg, "Value", null);
                ArgType.GetProperty("Info").SetValue(Arg, typeof(WSText).GetProperty("Value"), null);
                ArgType.GetProperty("Source").SetValue(Arg, Txt, null);
                Met.Invoke(Met.IsStatic ? null : Script, new object[] { Arg });
                if (Txt.Value == Value)
                    return;
            }
        }
        #endregion

        #region ISelectionSource
        public IEnumerable<ISelectable> GetSelectionSource()
        {
            return Children.OfType<ISelectable>();
        }

        public bool Insert(ISelectable Obj)
        {
            Children.Add(Obj as WSDataObject);
            return Obj is WSDataObject;
        }

        public bool Delete(ISelectable Obj)
        {
            if (!Contains(Obj))
                return false;
            Children.Remove((WSDataObject)Obj);
            return true;
        }

        public bool Contains(ISelectable Obj)
        {
            return Children.Contains(Obj as WSDataObject);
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
