/*
 * Lists the distinct page groups in one directory. A page group is the base name of files whose
 * extension starts with three digits after the dot, so plan.001 and Plan.002 yield the single
 * entry "Plan". Every navigation call goes through ScanDirectory, which serves a cached list while
 * its expiry time lies ahead and rereads the directory otherwise. The cursor is kept as the group
 * name rather than as an index, so after a rescan each move looks that name up again.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace Teldatra.CadLib
{
    public class FileGroupEnumerator
    {
        protected string m_Directory;
        protected string m_Current;
        /// <summary>
        /// Cached result of the last scan, filled by the constructor's Reset and replaced on each
        /// rescan.
        /// </summary>
        protected List<string> m_list;

        /// <summary>
        /// Expiry time of the cache, not the time of the last scan; its default, MinValue, makes
        /// the first call scan.
        /// </summary>
        protected DateTime m_lastScan;

        public FileGroupEnumerator(string Directory)
        {
            m_Directory = Directory;
            if (m_Directory == null)
            
                throw new ArgumentNullException("Directory");
            
            // Reset scans at once, so construction reads the directory through the virtual
            // FileSource, and a derived override runs before the derived constructor body.
            Reset();
        }
        public string Directory
        {
            get { return m_Directory; }
        }

        public string Current
        {
            get { return m_Current; }
        }

        public int CurrentKey
        {
            // Gives -1 when Current is null or its group vanished in a later scan.
            get { return m_list.IndexOf(m_Current); }
        }

        // returns an IEnumerable of the files within the directory of interest
        protected virtual IEnumerable<string> FileSource()
        {
            return System.IO.Directory.GetFiles(m_Directory);
        }

        private List<string> ScanDirectory()
        {
            // Each call inside the window pushes the expiry another second ahead, so calls less
            // than a second apart keep serving the cached list indefinitely.
            if (m_lastScan > DateTime.Now)
            {
                m_lastScan = DateTime.Now.AddSeconds(1.0);
                return m_list;
            }
            else
            {
                m_lastScan = DateTime.Now.AddSeconds(1.0);
                List<string> List = new List<string>();
                foreach (string n in FileSource())
                {
                    string ext = Path.GetExtension(n);
                    // Only the three characters after the dot are checked: ".001" and ".0042"
                    // pass, while ".txt" and ".1a2" do not.
                    if (ext.Length > 3 && char.IsDigit(ext[1]) && char.IsDigit(ext[2]) && char.IsDigit(ext[3]))
                    {
                        // Lower-casing makes "Plan.001" and "plan.002" count as one group.
                        List.Add(Path.GetFileNameWithoutExtension(n).ToLower());
                    }
                }
                m_list = new List<string>();
                // GroupBy keeps first-occurrence order, so the list follows FileSource's order;
                // then only the first letter is upper-cased, e.g. "plan" becomes "Plan".
                foreach (string k in List.GroupBy(x => x).Select(y => y.First()))
                    m_list.Add(k.Substring(0, 1).ToUpper() + k.Substring(1));
                return m_list;
            }
        }

        public bool MovePrevious()
        {
            List<string> list = ScanDirectory();
            // IndexOf is -1 when the current name is gone, so the move returns false and leaves
            // Current unchanged.
            var index = list.IndexOf(m_Current);
            if (index > 0)
            {
                m_Current = list[index - 1];
                return true;
            }
            else
                return false;
        }

        public bool MoveNext()
        {
            List<string> list = ScanDirectory();
            var index = list.IndexOf(m_Current);
            if (index >= 0 && index < list.Count - 1)
            {
                m_Current = list[index + 1];
                return true;
            }
            return false;
        }

        public bool MoveFirst()
        {
            List<string> list = ScanDirectory();
            if (list.Count > 0)
            {
                m_Current = list.First();
                return true;
            }
            return false;
        }

        public bool MoveLast()
        {
            List<string> list = ScanDirectory();
            if (list.Count > 0)
            {
                m_Current = list.Last();
                return true;
            }
            return false;
        }

        public bool MoveTo(int Key)
        {
            List<string> list = ScanDirectory();
            if ((Key >= 0) && (Key < list.Count))
            {
                m_Current = list[Key];
                return true;
            }
            return false;
        }

        public bool Contains(string FileGroup)
        {
            // Case-sensitive match against the capitalized names, so "Plan" is found but "plan" is
            // not.
            return ScanDirectory().Contains(FileGroup);
        }

        public void Reset()
        {
            List<string> list = ScanDirectory();
            if (list.Count > 0)
                m_Current = list.First();
            else
                m_Current = null;
        }

        public int Count()
        {
            List<string> list = ScanDirectory();
            return list.Count();
        }
    }
}
