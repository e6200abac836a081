/*
 * Parses parts out of paged binary data, either from one file or from a directory's page files
 * merged into one in-memory stream. Each page starts with a cHeaderSize-byte header whose total
 * size is split into a low 16-bit word at offset 4 and a high word at offset 20. The merge drops
 * every page header and writes only the bodies, trimmed to that size, after a single header-sized
 * gap. SmallParts and Parts then read a header and create parts until WSDataObject returns null.
 * Both overwrite the shared Version, Size and Crc properties as they go.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

namespace Teldatra.CadLib
{
    public class WSCParser
    {
        /// <summary>
        /// Version, Size and Crc are overwritten by every call to SmallParts or Parts, so they
        /// always describe the header of the last stream parsed by any of the four Get methods.
        /// </summary>
        public Int32 Version { get; set; }
        /// <summary>
        /// Built from two 16-bit words: for example, 0x1234 at offset 4 and 0x0001 at offset 0x14
        /// give 0x11234, which is 70196.
        /// </summary>
        public Int32 Size { get; set; }
        public ushort Crc { get; set; }

        /// <summary>
        /// Returns null when the directory is missing or the enumerator has no first page;
        /// otherwise it parses the merged bodies of all pages in enumeration order.
        /// </summary>
        public List<WSSmallPart> GetSmallParts(string strDirectory, string FileGroup)
        {
            if (Directory.Exists(strDirectory))
            {
                PageEnumerator pageEnumerator = new PageEnumerator(strDirectory, FileGroup);
                if (pageEnumerator.Current != null)
                {
                    // The capacity is preallocated at 100,000,000 bytes; pages are read through
                    // one reused 64 KiB buffer.
                    MemoryStream m = new MemoryStream(100000000);
                    byte[] bytes = new byte[65536];
                    // Body data starts after a header-sized gap. Nothing is written into that gap
                    // here, so it stays zero-filled and SmallParts reads Version, Size and Crc as
                    // 0 from the merged stream.
                    m.Seek(WSPage.cHeaderSize, SeekOrigin.Begin);
                    do
                    {
                        string fileName = pageEnumerator.Current;
                        if (File.Exists(fileName))
                        {
                            FileStream f = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                            int cnt = f.Read(bytes, 0, 65536);
                            // siz is the page's total byte count including its header, combined
                            // from the two words in the same way as Size.
                            int siz = BitConverter.ToUInt16(bytes, 4) + (BitConverter.ToUInt16(bytes, 20) << 16);
                            // Pages whose 16-bit value at offset 0x52 is nonzero add nothing here,
                            // but they are still closed and enumeration carries on to the next
                            // page.
                            if ((short)BitConverter.ToUInt16(bytes, 0x52) == 0)
                            {
                                if (cnt > 0)
                                {
                                    // First chunk: it skips the header and stops at siz. With cnt
                                    // 65536 and siz 70000, it writes 65536 minus cHeaderSize
                                    // bytes, and siz drops to 4464.
                                    int first = Math.Min(cnt, siz) - WSPage.cHeaderSize;
                                    if (first > 0)
                                        m.Write(bytes, WSPage.cHeaderSize, first);
                                    siz -= cnt;
                                    cnt = f.Read(bytes, 0, 65536);
                                }
                                // Later chunks are each cut to the remaining siz. Continuing the
                                // example, only 4464 bytes of the next read are written, and siz
                                // then goes negative, which ends the loop.
                                while ((cnt != 0) && (siz > 0))
                                {
                                    m.Write(bytes, 0, Math.Min(cnt, siz));
                                    siz -= cnt;
                                    cnt = f.Read(bytes, 0, 65536);
                                }
                            }
                            f.Close();
                        }
                    } while (pageEnumerator.MoveNext());
                    m.Seek(0, SeekOrigin.Begin);
                    List<WSSmallPart> Parts = SmallParts(m);
                    m.Dispose();
                    return Parts;
                }
            }
            return null;
        }
        /// <summary>
        /// The single-file form parses the file as it is, including its own header. It returns null
        /// if the file does not exist.
        /// </summary>
        public List<WSSmallPart> GetSmallParts(string strFile)
        {
            if (File.Exists(strFile))
            {
                FileStream fs = new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                List<WSSmallPart> Parts = SmallParts(fs);
                fs.Close();
                return Parts;
            }
            return null;
        }

        /// <summary>
        /// Merges pages like GetSmallParts, but includes every page regardless of the value at
        /// offset 0x52.
        /// </summary>
        public List<WSPart> GetParts(string strDirectory, string FileGroup)
        {
            if (Directory.Exists(strDirectory))
            {
                PageEnumerator pageEnumerator = new PageEnumerator(strDirectory, FileGroup);
                if (pageEnumerator.Current != null)
                {
                    MemoryStream m = new MemoryStream(100000000);
                    byte[] bytes = new byte[65536];
                    m.Seek(WSPage.cHeaderSize, SeekOrigin.Begin);
                    do
                    {
                        string fileName = pageEnumerator.Current;
                        if (File.Exists(fileName))
                        {
                            FileStream f = new FileStream(fileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                            int cnt = f.Read(bytes, 0, 65536);
                            int siz = BitConverter.ToUInt16(bytes, 4) + (BitConverter.ToUInt16(bytes, 20) << 16);
                            // The merged header takes the first page's version, so pins are read in its layout.
                            if (m.Length == 0 && cnt >= 4) { m.Seek(0, SeekOrigin.Begin); m.Write(bytes, 0, 4); m.Seek(WSPage.cHeaderSize, SeekOrigin.Begin); }
                            if (cnt > 0)
                            {
                                int first = Math.Min(cnt, siz) - WSPage.cHeaderSize;
                                if (first > 0)
                                    m.Write(bytes, WSPage.cHeaderSize, first);
                                siz -= cnt;
                                cnt = f.Read(bytes, 0, 65536);
                            }
                            while ((cnt != 0) && (siz > 0))
                            {
                                            m.Write(bytes, 0, Math.Min(cnt, siz));
                                            siz -= cnt;
                                            cnt = f.Read(bytes, 0, 65536);
                                        }
                            f.Close();
                        }
                    } while (pageEnumerator.MoveNext());
                    m.Seek(0, SeekOrigin.Begin);
                    List<WSPart> partList = Parts(m);
                    m.Dispose();
                    return partList;
                }
            }
            return null;
        }
        public List<WSPart> GetParts(string strFile)
        {
            if (File.Exists(strFile))
            {
                FileStream fs = new FileStream(strFile, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                List<WSPart> partList = Parts(fs);
                fs.Close();
                return partList;
            }
            return null;
        }

        /// <summary>
        /// Returns null if fewer than cHeaderSize bytes can be read, and an empty list if the
        /// header is read but no part qualifies. Only listed parts in Standard, Coil or MainBlock
        /// mode are kept.
        /// </summary>
        private List<WSSmallPart> SmallParts(Stream str)
        {
            List<WSSmallPart> Parts = new List<WSSmallPart>();
            byte[] bytes = new byte[WSPage.cHeaderSize];
            if (str.Read(bytes, 0, WSPage.cHeaderSize) == WSPage.cHeaderSize)
            {
                Version = BitConverter.ToInt32(bytes, 0);
                Size = BitConverter.ToUInt16(bytes, 4) + (BitConverter.ToUInt16(bytes, 0x14) << 16);
                Crc = BitConverter.ToUInt16(bytes, 0x12);
                // Ends only when CreateSmallParts returns null. Parts of any other mode are read
                // and then discarded.
                while (true)
                {
                    WSSmallPart w = WSDataObject.CreateSmallParts(str);
                    if (w == null)
                    {
                        break;
                    }
                    else if ((w.Mode == WSDataObject.PartMode.Standard) || (w.Mode == WSDataObject.PartMode.Coil) || (w.Mode == WSDataObject.PartMode.MainBlock))
                    {
                        if (w.IsListed)
                            Parts.Add(w);
                    }
                }
                return Parts;
            }
            return null;
        }
        /// <summary>
        /// Does the same as SmallParts but keeps every Standard, Coil or MainBlock part without
        /// checking IsListed. It first sets the encode mode from the header version.
        /// </summary>
        private List<WSPart> Parts(Stream str)
        {
            List<WSPart> Parts = new List<WSPart>();
            byte[] bytes = new byte[WSPage.cHeaderSize];
            if (str.Read(bytes, 0, WSPage.cHeaderSize) == WSPage.cHeaderSize)
            {
                Version = BitConverter.ToInt32(bytes, 0);
                Size = BitConverter.ToUInt16(bytes, 4) + (BitConverter.ToUInt16(bytes, 0x14) << 16);
                Crc = BitConverter.ToUInt16(bytes, 0x12);
                // Pins are read in the layout of the file's version.
                WSDataObject.SetEncodeMode((WSDataObject.VersionCode)Version);
                while (true)
                {
                    WSPart w = WSDataObject.CreateParts(str);
                    if (w == null)
                    {
                        break;
                    }
                    else if ((w.Mode == WSDataObject.PartMode.Standard) || (w.Mode == WSDataObject.PartMode.Coil) || (w.Mode == WSDataObject.PartMode.MainBlock))
                    {
                        Parts.Add(w);
                    }
                }
                return Parts;
            }
            return null;
        }
    }
}
