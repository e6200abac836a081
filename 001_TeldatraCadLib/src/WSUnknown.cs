/*
 * Keeps a record of an unrecognised type as raw bytes, including its four-byte type/size header,
 * so Write emits it unchanged; it renders nothing and reports the whole record as its Length.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Controls;
using System.Collections;

namespace Teldatra.CadLib
{
    public class WSUnknown : WSDataObject
    {
        public override List<FrameworkElement> Render()
        {
            return null;
        } 
        public override void RenderTo(IList List)
        {
        }

        public override int Length
        {
            get { return bytes.Length; }
        }

        /// <summary>
        /// The caller has already read the type and size words, so they are rebuilt low byte first
        /// at the front before the remaining sSize-4 bytes are read.
        /// </summary>
        public WSUnknown(UInt16 sTyp, UInt16 sSize, Stream Str)
        {
            bytes = new byte[sSize];

            bytes[0] = (byte)(sTyp & 0xFF); bytes[1] = (byte)(sTyp >> 8);
            bytes[2] = (byte)(sSize & 0xFF); bytes[3] = (byte)(sSize >> 8);
            Str.Read(bytes, 4, sSize - 4);
        }
        /// <summary>
        /// Copies the record at pos, sized by its Int16 length field at pos+2, and moves pos past
        /// it.
        /// </summary>
        public WSUnknown(ref byte[] sbytes, ref int pos)
        {
            int l = BitConverter.ToInt16(sbytes, pos + 2);
            bytes = new byte[l];
            Buffer.BlockCopy(sbytes, pos, bytes, 0, l);
            pos += l;
        }

        public override void Write(BinaryWriter writer)
        {
            writer.Write(bytes);
        }

        public override void WriteSubPart(BinaryWriter writer)
        {
            // Raw records have no sub-part form, so this always throws.
            throw new NotSupportedException();
        }
    }
}
