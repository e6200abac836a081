using System;
using System.IO;
using System.Windows;
using System.Windows.Media.Imaging;
using System.Windows.Controls;
using System.Windows.Shapes;
using System.Collections;

namespace Teldatra.CadLib
{
    /// <summary>
    /// スタンプ Describes an image that has been inserted into the drawing
    ///  (supports JPG,GIF,BMP data only !!!!!)
    /// </summary>
    public class WSImage : WSDataObject, WSDataObject.ISelectable
    {
        /// <summary>
        /// The numeric values are what the file stores in the data type field. Changing them breaks
        /// existing drawings.
        /// </summary>
        public enum ImageType : Int16
        {
            Bitmap = 1,
            Jpg = 2,
            Gif = 3
        }

        // ***********************  Properties ***********************

        public Int16 Reserved2, Reserved3;
        /// <summary>
        /// Width and height in drawing units. Added to Position, this gives the opposite corner
        /// used for selection and bounds.
        /// </summary>
        public WSPoint Size;                                                    // Size in X and Y direction
        private ImageType m_DataType;
        private MemoryStream m_Data;

        /// <summary>
        /// Renders the object to the passed accumulator list
        /// </summary>
        /// <param name="List">UIElement rendering accumulator list</param>
        public override void RenderTo(IList List)
        {
            Point ptPosition = Position.ToPoint(Zero);
            Point ptSize = Size.ToPoint();

            Image imgShow = new Image();
            imgShow.Margin = new Thickness(ptPosition.X, ptPosition.Y, 0, 0);
            imgShow.Width = ptSize.X;
            imgShow.Height = ptSize.Y;

            // Earlier decodes or writes leave the stream at its end. Without rewinding,
            // BitmapFrame.Create would read no data.
            m_Data.Seek(0L, SeekOrigin.Begin);      // make sure the memory stream pointer is at the begining
            if (WSDataObject.m_RenderBlack)          // Remap color bitmaps to black and white when printing 
            {
                // Decoding into a frame and wrapping it again gives a separate frame for print
                // output. OnLoad reads the whole stream now, so m_Data can be sought again later.
                imgShow.Source = BitmapFrame.Create(
                    BitmapFrame.Create(m_Data, BitmapCreateOptions.None, BitmapCacheOption.OnLoad));
            }
            else
            {
                imgShow.Source = BitmapFrame.Create(
                    m_Data, BitmapCreateOptions.None, BitmapCacheOption.OnLoad);
            }
            List.Add(imgShow);

            // Show Selection Markers when highlighted
            if (WSDataObject.m_DoHighlight)
            {
                // The outline is grown by one stroke width and shifted up and left by half of it,
                // so the 1 px line lies just around the picture instead of covering its edge.
                Rectangle rect = new Rectangle();
                rect.StrokeThickness = 1.0;
                rect.Width = ptSize.X + rect.StrokeThickness;
                rect.Height = ptSize.Y + rect.StrokeThickness;
                rect.Stroke = WSDataObject.MonochromeBrush;
                rect.Margin = new Thickness(ptPosition.X - rect.StrokeThickness / 2.0,
                                            ptPosition.Y - rect.StrokeThickness / 2.0,
                                            0, 0);
                List.Add(rect);
            }

            // Adjust Overall Dimensons
            WSDataObject.MinPoint.X = Math.Min(WSDataObject.MinPoint.X, ptPosition.X);
            WSDataObject.MinPoint.Y = Math.Min(WSDataObject.MinPoint.Y, ptPosition.Y);
            WSDataObject.MaxPoint.X = Math.Max(WSDataObject.MaxPoint.X, ptPosition.X + ptSize.X);
            WSDataObject.MaxPoint.Y = Math.Max(WSDataObject.MaxPoint.Y, ptPosition.Y + ptSize.Y);
        }


        // ***********************  Property Accessors ***********************

        public ImageType DataType
        {
            get { return m_DataType; }
        }

        public Int16 DataLength
        {
            // The length is cut to Int16. That is enough because CreateFromStream refuses data
            // over 30000 bytes.
            get { return (Int16)m_Data.Length; }
        }

        public MemoryStream Data
        {
            get { return m_Data; }
            set { if (value != null) { m_Data = value; } }
        }

        /// <summary>
        /// The header is 22 bytes (type, length, reserved, type, size, position, two reserved, data
        /// length). Odd data lengths round up one byte, because Write pads the data to an even
        /// size. For example, 1001 data bytes give 1024.
        /// </summary>
        public override int Length
        {
            get
            {
                int len = (int)m_Data.Length;
                return (len & 1) != 0 ? len + 23 : len + 22;
            }
        }


        // ***********************  Constructors ***********************
        /// <summary>
        /// Constructor
        /// </summary>
        public WSImage()
        {
        }

        /// <summary>
        /// Creates a new image from the stream data
        /// Type (JPG,GIF,BITMAP) is checked using the file header !!! not extension dependend
        /// </summary>
        public static WSImage CreateFromStream(Stream Str, WSPoint position)
        {
            // Keeps the data, plus header and padding, inside the 16-bit record length. Larger
            // inputs return null instead of an image.
            if (Str.Length > 30000)     // fail safe only !!! Actual data length limited to 32K -18  :(
            {
                return null;
            }
            WSImage img = new WSImage();
            img.Reserved1 = 0;
            Str.Seek(0L, SeekOrigin.Begin);
            // The first two bytes read little-endian identify the format: 0x4947 is "GI", 0xD8FF
            // is the JPEG start marker, 0x4D42 is "BM".
            UInt16 type = new BinaryReader(Str).ReadUInt16();
            switch (type)
            {
                case 0x4947:    // GIF
                    img.m_DataType = ImageType.Gif;
                    img.Size = GetGifSize(Str);
                    break;
                case 0xD8FF:            // JPG
                    img.m_DataType = ImageType.Jpg;
                    img.Size = GetJpgSize(Str);
                    break;
                case 0x4D42:            // BMP
                    img.m_DataType = ImageType.Bitmap;
                    img.Size = GetBmpSize(Str);
                    break;

                default:                // undefined
                    return null;
            }

            // copy contents to the storage bytearray
            Str.Seek(0L, SeekOrigin.Begin);
            img.Position = position;
            img.Reserved2 = 0;                          // constant
            // Fixed values written into every new image record. They are kept as given.
            img.Reserved3 = 16256;                      // constant

            // Padding to an even length means the buffer can be one byte longer than the stream.
            // That last byte stays zero, because the read only fills what the stream holds.
            short slen = (short)Str.Length;
            if ((slen & 1) != 0)
            {
                slen++;                                 // extend string for even length
            }
            byte[] bytes = new byte[slen];
            Str.Read(bytes, 0, slen);              // read one long string at once
            // Wraps the padded buffer with a fixed length, so DataLength and Length already
            // include the pad byte.
            img.Data = new MemoryStream(bytes, 0, slen);

            return img;
        }
        private static WSPoint GetGifSize(Stream Str)
        {
            // The GIF logical screen width and height are two little-endian 16-bit values at byte
            // 6.
            Str.Seek(6L, SeekOrigin.Begin);
            BinaryReader reader = new BinaryReader(Str);
            return new WSPoint(reader.ReadInt16(), reader.ReadInt16());
        }
        /// <summary>
        /// Scans for the 0xFF 0xC0 (SOF0) marker. Images without that marker, such as progressive
        /// JPEGs, give a size of 0 × 0.
        /// </summary>
        private static WSPoint GetJpgSize(Stream Str)
        {
            Str.Seek(0L, SeekOrigin.Begin);

            int code = Str.ReadByte();
            while (code >= 0)
            {
                if (code == 0xff)
                {
                    code = Str.ReadByte();
                    if (code == 0xc0)       // Start of data frame
                    {
                        // Skips the segment length and sample precision. Height and width then
                        // follow as big-endian 16-bit values, height first.
                        Str.Seek(3, SeekOrigin.Current);
                        short h = (short)((Str.ReadByte() << 8) + Str.ReadByte());
                        return new WSPoint((short)((Str.ReadByte() << 8) + Str.ReadByte()), h);
                    }
                }
                else
                {
                    code = Str.ReadByte();
                }
            }
            return new WSPoint(0, 0);       // no data frame found - no file or wrong jpgstructure

        }
        /// <summary>
        /// The BITMAPINFOHEADER width and height are 32-bit values at byte 18. The cast keeps only
        /// the low 16 bits, and a negative (top-down) height stays negative.
        /// </summary>
        private static WSPoint GetBmpSize(Stream Str)
        {
            Str.Seek(18L, SeekOrigin.Begin);
            // Quick and Dirty (no Overflow test for UINT32 -> short
            BinaryReader reader = new BinaryReader(Str);
            return new WSPoint((short)reader.ReadUInt32(), (short)reader.ReadUInt32());
        }

        /// <summary>
        /// Constructor
        /// Creates a new image from the binary file
        /// Usage: Main parts only
        /// </summary>
        /// <param name="sTyp">unsigned short for WSObject type</param>
        /// <param name="sSize">unsigned short for objectlength</param>
        /// <param name="Str">Filestream or memoryStream for object data</param>
        public WSImage(UInt16 sTyp, UInt16 sSize, Stream Str)
        {
            // The stream has already been positioned after the 4-byte type and length. The body
            // therefore starts at offset 0 here, 4 bytes before the array-reader offsets.
            bytes = new byte[sSize - 4];
            // On a short read no fields are set and m_Data stays null. Later rendering or writing
            // would then fail.
            if (Str.Read(bytes, 0, sSize - 4) == sSize - 4)
            {
                Reserved1 = BitConverter.ToInt16(bytes, 0);
                m_DataType = (ImageType)BitConverter.ToInt16(bytes, 2);
                Size = new WSPoint(BitConverter.ToInt16(bytes, 4), BitConverter.ToInt16(bytes, 6));
                Position = new WSPoint(BitConverter.ToInt16(bytes, 8), BitConverter.ToInt16(bytes, 10));
                Reserved2 = BitConverter.ToInt16(bytes, 12);
                Reserved3 = BitConverter.ToInt16(bytes, 14);
                short len = BitConverter.ToInt16(bytes, 16);
                // The picture bytes are used in place from the record buffer, 18 bytes into the
                // body, without a copy.
                m_Data = new MemoryStream(bytes, 18, len);
            }
        }

        /// <summary>
        /// Constructor
        /// Creates a new image from the byte array at the given file position
        /// Usage: Main parts only
        /// </summary>
        /// <param name="bytes">byte array</param>
        /// <param name="pos">position in byte array </param>
        public WSImage(ref byte[] bytes, ref int pos)
        {
            Reserved1 = BitConverter.ToInt16(bytes, (pos + 4));
            m_DataType = (ImageType)BitConverter.ToInt16(bytes, (pos + 6));
            Size = new WSPoint(BitConverter.ToInt16(bytes, (pos + 8)), BitConverter.ToInt16(bytes, (pos + 10)));
            Position = new WSPoint(BitConverter.ToInt16(bytes, (pos + 12)), BitConverter.ToInt16(bytes, (pos + 14)));
            Reserved2 = BitConverter.ToInt16(bytes, (pos + 16));
            Reserved3 = BitConverter.ToInt16(bytes, (pos + 18));
            short len = BitConverter.ToInt16(bytes, (pos + 20));
            m_Data = new MemoryStream(bytes, pos + 22, len);
            // Advances by the stored record length, which includes the header and padding.
            pos = pos + BitConverter.ToInt16(bytes, (pos + 2));
        }

        /// <summary>
        /// Constructor
        /// Creates a new image from the byte array at the given file position
        /// Usage: Sub Parts only
        /// </summary>
        /// <param name="abspos">origin of the subpart</param>
        /// <param name="bytes">file contents as single byte array</param>
        /// <param name="pos">position in byte array </param>
        public WSImage(WSPoint abspos, ref byte[] bytes, ref int pos)
        {
            // Subpart records have no length field. Every offset is therefore 2 smaller than in
            // the main-part layout.
            Zero = abspos;
            Reserved1 = BitConverter.ToInt16(bytes, (pos + 2));
            m_DataType = (ImageType)BitConverter.ToInt16(bytes, (pos + 4));
            Size = new WSPoint(BitConverter.ToInt16(bytes, (pos + 6)), BitConverter.ToInt16(bytes, (pos + 8)));
            Position = new WSPoint(BitConverter.ToInt16(bytes, (pos + 10)), BitConverter.ToInt16(bytes, (pos + 12)));
            Reserved2 = BitConverter.ToInt16(bytes, (pos + 14));
            Reserved3 = BitConverter.ToInt16(bytes, (pos + 16));
            short len = BitConverter.ToInt16(bytes, pos + 18);
            m_Data = new MemoryStream(bytes, pos + 20, len);
            // 20 header bytes plus the data length. The padding is already counted in len.
            pos = pos + len + 20;
        }

        // ***********************  Methodes ***********************
        /// <summary>
        /// Generates a binary datastring out of the current object and returns it to the caller
        /// Main Parts only
        /// </summary>
        public override void Write(BinaryWriter writer)
        {
            // The image type is written as a full 16-bit word instead of a type byte plus a style
            // byte.
            writer.Write((Int16)ObjectType.Image);
            writer.Write((Int16)Length);
            writer.Write(Reserved1);
            writer.Write((Int16)m_DataType);
            writer.Write(Size.X);
            writer.Write(Size.Y);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Reserved2);
            writer.Write(Reserved3);
            Int16 intLen = (Int16)m_Data.Length; // always an even number of byte is required within the string because memorystream length is allways even
            if ((intLen & 1) != 0)
            {
                // The pad byte comes from the zero-filled buffer below. Only m_Data.Length bytes
                // are copied from the stream.
                intLen++;   // extend string for even length
            }

            writer.Write(intLen);

            bytes = new byte[intLen];
            m_Data.Seek(0L, SeekOrigin.Begin);
            m_Data.Read(bytes, 0, (int)m_Data.Length);
            writer.Write(bytes);
        }

        /// <summary>
        /// Same as Write, but without the 2-byte length field, to match the subpart reader.
        /// </summary>
        public override void WriteSubPart(BinaryWriter writer)
        {
            writer.Write((Int16)ObjectType.Image);
            writer.Write(Reserved1);
            writer.Write((Int16)m_DataType);
            writer.Write(Size.X);
            writer.Write(Size.Y);
            writer.Write(Position.X);
            writer.Write(Position.Y);
            writer.Write(Reserved2);
            writer.Write(Reserved3);
            Int16 intLen = (Int16)m_Data.Length; // always an even number of byte is required within the string because memorystream length is allways even
            if ((intLen & 1) != 0)
            {
                intLen++;   // extend string for even length
            }

            writer.Write(intLen);

            bytes = new byte[intLen];
            m_Data.Seek(0L, SeekOrigin.Begin);
            m_Data.Read(bytes, 0, (int)m_Data.Length);
            writer.Write(bytes);
        }
        /// <summary>
        /// Size is treated as an offset from Position, so the box is Position to Position + Size. A
        /// partial selection counts any corner inside the range. A full selection needs both
        /// diagonal corners inside.
        /// </summary>
        public bool IsSelected(WSPoint Pos1, WSPoint Pos2, SelectionMode Mode)
        {
            WSPoint ptOffset1 = Pos1.Relative(Zero);
            WSPoint ptOffset2 = Pos2.Relative(Zero);
            WSPoint ptOffset3 = Position.Absolute(Size);

            if (Mode == SelectionMode.Select_Part)
            {
                if (Position.IsInRange(ptOffset1, ptOffset2) || ptOffset3.IsInRange(ptOffset1, ptOffset2) ||
                   (new WSPoint(Position.X, ptOffset3.Y)).IsInRange(ptOffset1, ptOffset2) ||
                   (new WSPoint(ptOffset3.X, Position.Y)).IsInRange(ptOffset1, ptOffset2)
                   )
                {
                    Selected = true;
                    return true;
                }
                else
                    return false;
            }
            if (Mode == SelectionMode.Select_Full)
            {
                if (Position.IsInRange(ptOffset1, ptOffset2) && ptOffset3.IsInRange(ptOffset1, ptOffset2))
                {
                    Selected = true;
                    return true;
                }
                return false;
            }
            return false;
        }

        public bool IsSelected(WSPoint Pos1)
        {
            WSPoint P = Pos1.Relative(Zero);
            // A single click selects when it falls anywhere inside the picture's rectangle.
            if (P.IsInRange(Position, Position.Absolute(Size)))
            {
                Selected = true;
                return true;
            }
            return false;
        }


        public bool Selected { get; set; }

        public void Move(WSPoint delta)
        {
            Position = Position.Absolute(delta);
        }

        public void MeasurePartBorder(WSPoint abspos, ref WSPoint minpos, ref WSPoint maxpos)
        {
            // The bounds take the two diagonal corners, moved by the subpart offset.
            WSPoint absposa = Position.Absolute(abspos); // subpart adjusted absolute position
            minpos.X = Math.Min(minpos.X, absposa.X);
            minpos.Y = Math.Min(minpos.Y, absposa.Y);
            maxpos.X = Math.Max(maxpos.X, absposa.X);
            maxpos.Y = Math.Max(maxpos.Y, absposa.Y);
            //
            absposa = (Position.Absolute(Size)).Absolute(abspos); // subpart adjusted absolute position
            minpos.X = Math.Min(minpos.X, absposa.X);
            minpos.Y = Math.Min(minpos.Y, absposa.Y);
            maxpos.X = Math.Max(maxpos.X, absposa.X);
            maxpos.Y = Math.Max(maxpos.Y, absposa.Y);

        }

        /// <summary>
        /// Moves the reference point (Zero) of an object only and adjusts the position relative to the new reference point without moving the objectz
        /// </summary>
        /// <param name="delta">Position adjustment vector (old position - new position)</param>
        public void MoveReference(WSPoint delta)
        {
            Zero = Zero.Absolute(delta);
            Position = Position.Relative(delta);
        }

    }
}
