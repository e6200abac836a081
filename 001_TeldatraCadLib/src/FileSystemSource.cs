using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.IO.Compression;

// Namespace
namespace Teldatra.CadLib
{
    // Class
    public class FileSystemSource<T> : IDisposable
    {
        // Member Fields
        protected string m_Directory;

        public virtual T GetPLCDatabase()
        {
            throw new NotImplementedException();
        }

        public virtual bool DeletePLCDatabase()
        {
            return false;
        }

        /// <summary>
        /// A Parameter to indicate if a FileSystemSource is read only
        /// </summary>
        public bool IsReadOnly { get; protected set; }

        public bool HasDataBase { get; protected set; }
        // Member Functions
        public string Directory
        {
            get { return m_Directory; }
        }

        public FileSystemSource(string Directory)
        {
            m_Directory = Directory;
            this.IsReadOnly = false;
            this.HasDataBase = true;
        }

        public virtual PageEnumerator GetPageEnumerator(string FileGroup)
        {
            return new PageEnumerator(m_Directory, FileGroup);
        }

        public virtual FileGroupEnumerator GetPageGroupEnumerator()
        {
            return new FileGroupEnumerator(m_Directory);
        }

        /// <summary>
        /// Loads and returns the definition of a WSPage.
        /// </summary>
        /// <param name="FileName">Name of the file where the WSPage is stored.</param>
        /// <param name="lockFile">Lock File (opens File with Mode FileMode.Open and FileAccess.Read if not set)</param>
        public virtual WSPage Load(string FileName, bool lockFile=false)
        {
            return WSPage.Open(FileName, lockFile);
        }

        // Function per avere lo Stream relativo a un certo File
        public virtual Stream GetStream(string FileName)
        {
            // OpenOrCreate creates an empty file when the name is absent; the name is taken
            // relative to the source folder, unlike FileExists and Delete, which use the path as
            // given.
            return System.IO.File.Open(Path.Combine(m_Directory, FileName), FileMode.OpenOrCreate);
        }

        public virtual bool FileExists(string FileName)
        {
            return System.IO.File.Exists(FileName);
        }

        public virtual void Save(WSPage Page)
        {
            // Saves under the page name inside the source folder; the other overload writes to the
            // given path as is.
            Page.Save(Path.Combine(m_Directory, Page.Name));
        }

        public virtual void Save(WSPage Page, string FileName)
        {
            Page.Save(FileName);
        }

        public virtual void Delete(string FileName)
        {
            System.IO.File.Delete(FileName);
        }

        /// <summary>
        /// Function to open a filesystem if necessary
        /// </summary>
        public virtual void Open() { }

        /// <summary>
        /// Function to Close a filesystem if necessary
        /// </summary>
        public virtual void Close() { }

        /// <summary>
        /// IDisposable Close Function
        /// </summary>
        public void Dispose()
        {
            Close();
        }

        /// <summary>
        /// Zips the whole folder tree into FileName, skipping files that match "Snap*.zip" at any
        /// depth so earlier snapshots are not packed again.
        /// </summary>
        public virtual void SaveToZip(string FileName)
        {
            List<Regex> excludeList = new List<Regex>();
            excludeList.Add(new Wildcard("Snap*.zip"));

            // now actually zip the file
            using (FileStream fs = new FileStream(FileName, FileMode.Create))
            {
                using (ZipArchive zipArchive = new ZipArchive(fs, ZipArchiveMode.Create))
                {
                    // The archive must be disposed before the stream so the zip central directory
                    // is written out.
                    ZipDirectory(zipArchive, m_Directory, excludeList, null);
                }
                // Destroy FileStream to Close File
                fs.Close();
            }
        }

        /// <summary>
        /// Entry names keep the path below the root folder, e.g. "sub/a.001"; files in the root
        /// itself are stored by bare name.
        /// </summary>
        private static void ZipDirectory(ZipArchive zipArchive, string srcDir,
                                         IEnumerable<Regex> excludeFileList = null,
                                         IEnumerable<Regex> excludeDirList = null,
                                         string rootDir = "")
        {
            if (!System.IO.Directory.Exists(srcDir))
                throw new Exception("source directory for zipping doesn't exit");

            DirectoryInfo directoryInfo = new DirectoryInfo(srcDir);

            directoryInfo.GetFiles().ToList().ForEach(file =>
            {
                if (excludeFileList == null || excludeFileList.Where(rule => rule.IsMatch(file.Name)).Count() == 0)
                {
                    zipArchive.CreateEntryFromFile(file.FullName,
                        string.IsNullOrEmpty(rootDir)
                        ? file.Name
                        : Path.Combine(rootDir, file.Name));
                }
            });

            // RECURSION !
            directoryInfo.GetDirectories().ToList()
            .ForEach(directory =>
            {
                if (excludeDirList == null || excludeDirList.Where(rule => rule.IsMatch(directory.Name)).Count() == 0)
                {
                    ZipDirectory(zipArchive, directory.FullName,
                        excludeFileList, excludeDirList,
                        string.IsNullOrEmpty(rootDir) ? directory.Name
                            : Path.Combine(rootDir, directory.Name));
                }
            });
        }
    }
}
