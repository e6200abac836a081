/*
 * Walks the numbered pages of one file group, such as plan.001 and plan.002, keyed by their
 * lower-cased extension. ScanDirectory builds a dictionary from extension to lower-cased full
 * path, ordered so that shorter extensions come first. It caches that dictionary for a sliding
 * one-second window, which Invalidate clears. The cursor is a key/value pair taken from a scan,
 * and each move looks its key up again in the current dictionary. A page that disappeared
 * therefore makes MoveNext and MovePrevious return false.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;

// Namespace
namespace Teldatra.CadLib
{
    // Class
    public class PageEnumerator
    {
        // Member Fields
        protected string m_Directory;
        protected string m_FileGroup;
        protected KeyValuePair<string, string> m_Current;
        public PageEnumerator(string Directory, string FileGroup)
        {
            m_Directory = Directory;
            if (m_Directory == null)
                throw new ArgumentNullException("Directory");
            if (FileGroup == null)
                throw new ArgumentNullException("FileGroup");
            // A bare group name becomes a search pattern, e.g. "plan" becomes "plan.*". A name
            // that already has an extension is used as-is as the pattern.
            if (Path.HasExtension(FileGroup))
                m_FileGroup = FileGroup;
            else
                m_FileGroup = FileGroup + ".*";
            Reset();
        }
        // Member Functions
        public string Directory
        {
            get { return m_Directory; }
        }

        public string FileGroup
        {
            get { return m_FileGroup; }
        }

        public string Current
        {
            // Lower-cased full path of the current page, or null when the group was empty at
            // Reset.
            get { return m_Current.Value; }
        }

        public virtual WSPage GetCurrentPage()
        {
            return WSPage.Open(Current);
        }

        public virtual void Save(WSPage Page)
        {
            Page.Save(Path.Combine(m_Directory, Page.Name));
        }

        public virtual void Delete(string FileName)
        {
            System.IO.File.Delete(FileName);
        }

        /// <summary>
        /// Any other file already named newName in the same folder is deleted first, because File.Move
        /// fails when the target exists.
        /// </summary>
        public virtual void RenameAndOverwrite(string fileName, string newName)
        {
            var fileDir = System.IO.Path.GetDirectoryName(fileName);
            var file = System.IO.Path.Combine(fileDir, newName);
            // Comparing full paths case-insensitively stops a rename onto the same file, such as a
            // change of letter case only, from deleting the source before the move.
            if (System.IO.File.Exists(file) && !string.Equals(System.IO.Path.GetFullPath(file), System.IO.Path.GetFullPath(fileName), StringComparison.OrdinalIgnoreCase))
            {
                System.IO.File.Delete(file);
            }
            System.IO.File.Move(fileName, file);
        }

        public virtual void DeleteFileByKey(string Key)
        {
            // Looks in the cached dictionary without rescanning and does not remove the key. The
            // page therefore stays listed until the cache expires or Invalidate is called.
            if (m_list.ContainsKey(Key))
            {
                var file = m_list[Key];
                System.IO.File.Delete(file);
            }
        }

        public string CurrentKey
        {
            get { return m_Current.Key; }
        }

        // returns an IEnumerable of the files of the file group within the directory of interest
        protected virtual IEnumerable<string> FileSource()
        {
            // Because of this lower-casing, the dictionary values are lower-case paths. Together
            // with the lower-cased keys, MoveTo and Contains need lower-case keys such as ".001".
            return System.IO.Directory.GetFiles(m_Directory, m_FileGroup).Select(x => x.ToLower());
        }

        protected Dictionary<string, string> m_list;
        private Dictionary<string, string> ScanDirectory()
        {
            // Same sliding rule as the group enumerator: every call inside the window moves the
            // expiry one second ahead and returns the cached dictionary.
            if (m_lastScan > DateTime.Now)
            {
                m_lastScan = DateTime.Now.AddSeconds(1.0);
                return m_list;
            }
            else
            {
                m_lastScan = DateTime.Now.AddSeconds(1.0);
                m_list = new Dictionary<string, string>();
                // Padding to five characters with dots sorts by digit count first. ".999" becomes
                // "..999" while ".1000" stays ".1000", and '.' orders below '1', so page 999 comes
                // before page 1000.
                var files = FileSource().OrderBy(x => Path.GetExtension(x).PadLeft(5, '.'));
                foreach (string n in files)
                {
                    string ext = Path.GetExtension(n);
                    if (ext.Length > 3 && char.IsDigit(ext[1]) && char.IsDigit(ext[2]) && char.IsDigit(ext[3]))
                    {
                        // Add throws on a repeated extension, which happens when the pattern
                        // matches several base names carrying the same number.
                        m_list.Add(ext.ToLower(), n);
                    }
                }
                return m_list;
            }
        }

        public bool MovePrevious()
        {
            Dictionary<string, string> List = ScanDirectory();
            // Keys and ElementAt enumerate the same dictionary, so an index found in Keys
            // addresses the same entry in ElementAt.
            var index = List.Keys.ToList().IndexOf(m_Current.Key);
            if (index > 0)
            {
                m_Current = List.ElementAt(index - 1);
                return true;
            }
            else
                return false;
        }

        public bool MoveNext()
        {
            Dictionary<string, string> List = ScanDirectory();
            var index = List.Keys.ToList().IndexOf(m_Current.Key);
            if (index >= 0 && index < List.Count - 1)
            {
                m_Current = List.ElementAt(index + 1);
                return true;
            }
            return false;
        }

        public bool MoveFirst()
        {
            Dictionary<string, string> List = ScanDirectory();
            if (List.Keys.Count > 0)
            {
                m_Current = List.First();
                return true;
            }
            return false;
        }

        public bool MoveLast()
        {
            Dictionary<string, string> List = ScanDirectory();
            if (List.Keys.Count > 0)
            {
                m_Current = List.Last();
                return true;
            }
            return false;
        }

        public bool MoveTo(string Key)
        {
            Dictionary<string, string> List = ScanDirectory();
            var keys = List.Keys.ToList();
            var index = keys.IndexOf(Key);
            // Once a key is found, its index is always below Count; an unknown key gives -1, and
            // the method returns false.
            if ((index >= 0) && (index < List.Count))
            {
                m_Current = List.ElementAt(index);
                return true;
            }
            return false;
        }

        public bool MoveTo(WSDataObject.PageUri Uri)
        {
            // Moves to whatever key the uri's GetExtension yields, so that key must match the
            // lower-cased extension form.
            return MoveTo(Uri.GetExtension());
        }

        public bool Contains(string Key)
        {
            return ScanDirectory().Keys.Contains(Key);
        }

        public void Reset()
        {
            Dictionary<string, string> List = ScanDirectory();
            if (List.Count > 0)
                m_Current = List.First();
            else
                // An empty KeyValuePair (Key = null, Value = null) is used as the default value.
                m_Current = new KeyValuePair<string, string>(null, null);
        }

        public int Count()
        {
            Dictionary<string, string> List = ScanDirectory();
            return List.Count();
        }

        /// <summary>
        /// Returns the page id of the highest extension by page number, or null when the group has
        /// no pages.
        /// </summary>
        public string GetLastNumber()
        {
            // Uses the same padded ordering as the scan, but descending, so ".1000" wins over
            // ".999". The winning key is then converted through PageUri.
            var result = ScanDirectory().OrderByDescending(x => x.Key.PadLeft(5, '.')).Select(x => x.Key).FirstOrDefault();
            if (result != null)
            {
                WSDataObject.PageUri pageUri = new WSDataObject.PageUri(result);
                return pageUri.GetPageId();
            }
            return null;

        }

        protected DateTime m_lastScan;
        public void Invalidate()
        {
            // MinValue always lies before now, so the next call of any navigation or count method
            // rescans the directory.
            m_lastScan = DateTime.MinValue;
        }
    }
}
