/*
 * A page store kept inside a single zip file, whose path is held in m_Directory. Between Open and
 * Close one archive stays open in update mode and m_Archive serves reads and writes. Otherwise
 * each operation opens the file, works on a short-lived ZipArchive and disposes it, which commits
 * any update. The enumerators list only root-level entries and read the zip file themselves each
 * time.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Input;

namespace Teldatra.CadLib
{
    public class ZipFileSource<T> : FileSystemSource<T>, IDisposable
    {
        public ZipFileSource(string ZipFile): base(ZipFile)
        {
            IsReadOnly = false;
            HasDataBase = false;
        }

        public override PageEnumerator GetPageEnumerator(string FileGroup)
        {
            return new ZipPageEnumerator(m_Directory,FileGroup);
        }
        public override FileGroupEnumerator GetPageGroupEnumerator()
        {
            return new ZipFileGroupEnumerator(m_Directory);
        }
        /// <summary>
        /// Uses the open archive when there is one, otherwise a read-mode archive for this call
        /// only. The page Id is built from the entry name's extension.
        /// </summary>
        public override WSPage Load(string FileName, bool lockFile = false)
        {
            WSPage p = null;
            if (m_Archive != null)
            {
                System.IO.Compression.ZipArchiveEntry entry = m_Archive.GetEntry(FileName);
                System.IO.Stream Str = entry.Open();
                p = WSPage.Open(Str, FileName);
                Str.Close();
            }
            else
            {
                using (FileStream f = File.Open(m_Directory, FileMode.Open))
                {
                    using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f))
                    {
                        System.IO.Compression.ZipArchiveEntry entry = arch.GetEntry(FileName);
                        System.IO.Stream Str = entry.Open();
                        p = WSPage.Open(Str, FileName);
                        Str.Close();
                    }
                }
            }
            string strExt = System.IO.Path.GetExtension(FileName);
            p.Id = new WSDataObject.PageUri(strExt);
            return p;
        }
        /// <summary>
        /// Works only while the archive is open and returns null otherwise. A missing entry is
        /// created, so a name that is not there yet gives an empty writable stream.
        /// </summary>
        public override System.IO.Stream GetStream(string FileName)
        {
            System.IO.Stream Str = m_Archive?.GetEntry(FileName)?.Open();
            if (Str == null)
            {
                Str = m_Archive?.CreateEntry(FileName)?.Open();
            }
            return Str;
       }
        /// <summary>
        /// When the archive is closed, it opens the file in read mode just to look up the entry.
        /// </summary>
        public override bool FileExists(string FileName)
        {
            if (m_Archive != null)
            {
                return (m_Archive?.GetEntry(FileName) != null);
            }
            else
            {
                using (FileStream f = File.Open(m_Directory, FileMode.Open))
                {
                    using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f))
                    {
                        return (arch.GetEntry(FileName) != null);
                    }
                }
            }
        }
        public override void Save(WSPage Page)
        {
            Save(Page, Page.Name);
        }
        /// <summary>
        /// Opens the existing entry or creates it. Without an open archive, the update-mode archive
        /// is disposed at the end of the using block, which is what writes the change into the zip
        /// file.
        /// </summary>
        public override void Save(WSPage Page, string FileName)
        {
            System.IO.Stream Str;
            if (m_Archive != null)
            {
                Str = m_Archive.GetEntry(FileName)?.Open();
                if (Str == null)
                {
                    Str = m_Archive.CreateEntry(FileName).Open();
                }
                Page.Save(Str);
                Str.Close();
            }
            else
            {
                using (FileStream f = File.Open(m_Directory, FileMode.Open))
                {
                    using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                    {
                        Str = arch.GetEntry(FileName)?.Open();
                        if (Str == null)
                        {
                            Str = arch.CreateEntry(FileName).Open();
                        }
                        Page.Save(Str);
                        Str.Close();
                    }
                }
            }
        }
        public override void Delete(string  FileName)
        {
            if (m_Archive != null)
            {
                m_Archive.GetEntry(FileName)?.Delete();
            }
            else
            {
                using (FileStream f = File.Open(m_Directory, FileMode.Open))
                {
                    using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                    {
                        arch.GetEntry(FileName)?.Delete();
                    }
                }
            }
        }
        /// <summary>
        /// Releases any archive that is already open first. Because leaveOpen is false, disposing
        /// the archive also closes the FileStream.
        /// </summary>
        public override void Open()
        {
            Close();
            FileStream f = File.Open(m_Directory, FileMode.Open);
            m_Archive = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update, false); 
        }
        /// <summary>
        /// Disposing the update-mode archive writes all pending changes to the file.
        /// </summary>
        public override void Close()
        {
            m_Archive?.Dispose();
            m_Archive = null;
        }
        /// <summary>
        /// Closes first so pending updates are written and the file can be copied. File.Copy throws
        /// if FileName already exists. The archive is reopened even when the copy fails.
        /// </summary>
        public override void SaveToZip(string FileName)
        {
            bool wasOpen = m_Archive != null;
            Close();
            try
            {
                File.Copy(m_Directory,FileName);
            }
            finally
            {
                if (wasOpen)
                    Open();
            }
        }
        /// <summary>
        /// Null except between Open and Close.
        /// </summary>
        private System.IO.Compression.ZipArchive m_Archive;
    }

    public class ZipPageEnumerator : PageEnumerator
    {
        public ZipPageEnumerator(string Directory,string FileGroup) : base(Directory,FileGroup)
        {
        }

        /// <summary>
        /// Materialised with ToList inside the using blocks, so the names survive after the archive
        /// and file are disposed.
        /// </summary>
        protected override IEnumerable<string> FileSource()
        {
           Wildcard inFilter = new Wildcard(m_FileGroup, System.Text.RegularExpressions.RegexOptions.IgnoreCase);
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f))
                {
                    // Only entries at the archive root are listed: for "pages/a.wsp", Name is
                    // "a.wsp" (5 characters) against a FullName of 11, so it is skipped. Names are
                    // matched against FileGroup ignoring case.
                    return arch.Entries.Where(x => (x.Name.Length == x.FullName.Length) && inFilter.IsMatch(x.Name)).Select(x => x.Name).ToList();
                }
            }
        }

       /// <summary>
       /// Returns null when there is no current entry. Otherwise it reads the page through a
       /// read-mode archive, like ZipFileSource.Load.
       /// </summary>
       public override WSPage GetCurrentPage()
        {
            if (Current == null)
                return null;
            string strFile = Current;
            WSPage p = null;
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f))
                {

                    System.IO.Compression.ZipArchiveEntry entry = arch.GetEntry(strFile);
                    System.IO.Stream Str = entry.Open();
                    p = WSPage.Open(Str, strFile);
                    Str.Close();
                }
            }
            string strExt = System.IO.Path.GetExtension(strFile);
            p.Id = new WSDataObject.PageUri(strExt);
            return p;
        }
        public override void Save(WSPage Page)
        {
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                {
                    System.IO.Stream Str = arch.GetEntry(Page.Name)?.Open();
                    if (Str == null)
                    {
                        Str = arch.CreateEntry(Page.Name).Open();
                    }
                    Page.Save(Str);
                    Str.Close();
                }
            }
        }
        public override void Delete(string FileName)
        {
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                {
                    arch.GetEntry(FileName)?.Delete();
                }
            }
        }
        /// <summary>
        /// Equal names return at once; otherwise the entry would be deleted as the target before it
        /// could be copied. The target is deleted, the source is copied into a new entry, and then
        /// the source is deleted, all inside one update archive that commits on dispose.
        /// </summary>
        public override void RenameAndOverwrite(string fileName,string newName)
        {
            if (fileName == newName) return;
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                {
                    arch.GetEntry(newName)?.Delete();
                    System.IO.Compression.ZipArchiveEntry file = arch.GetEntry(fileName);
                    System.IO.Compression.ZipArchiveEntry newFile = arch.CreateEntry(newName);
                    // Both streams are disposed before file.Delete runs.
                    using (Stream sourceStream = file.Open(), toStream = newFile.Open())
                         sourceStream.CopyTo(toStream);
                    file.Delete();
                }
            }
        }
        /// <summary>
        /// The key is translated to a file name through m_list. An unknown key, or a name with no
        /// entry, changes nothing.
        /// </summary>
        public override void DeleteFileByKey(string Key)
        {
            if (m_list.ContainsKey(Key))
            {
                string FileName = m_list[Key];
                using (FileStream f = File.Open(m_Directory, FileMode.Open))
                {
                    using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f, System.IO.Compression.ZipArchiveMode.Update))
                    {
                        System.IO.Compression.ZipArchiveEntry entry = arch.GetEntry(FileName);
                        entry?.Delete();
                    }
                }
            }
        }
    }

    public class ZipFileGroupEnumerator: FileGroupEnumerator
    {
        public ZipFileGroupEnumerator(string Directory) : base(Directory)
        {
        }
        /// <summary>
        /// Lists every root-level entry name with no wildcard filter, and builds the list before
        /// the archive is closed.
        /// </summary>
        protected override IEnumerable<string> FileSource()
        {
            IEnumerable<string> names;
            using (FileStream f = File.Open(m_Directory, FileMode.Open))
            {
                using (System.IO.Compression.ZipArchive arch = new System.IO.Compression.ZipArchive(f))
                {
                    names = arch.Entries.Where(x => (x.Name.Length == x.FullName.Length)).Select(x => x.Name).ToList();
                }
            }
            return names;
        }
    }
}
