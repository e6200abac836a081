/*
 * Tests for the page and group enumerators over a project folder and a project zip, and for the
 * zip source and the CRC-32 helper. The constructor gives each test a fresh temporary folder, and
 * Dispose deletes it. Tests fill that folder with Touch for loose files or MakeZip for an archive,
 * then check counts, sort order, cursor moves and lookups.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Text;
using Xunit;

namespace Teldatra.CadLib.Tests
{
    /// <summary>
    /// Page groups and pages of a project folder and of a project zip. Page files are numbered
    /// by their extension; files without three leading digits there are not pages. PageUri and
    /// everything deriving from WSDataObject need PresentationCore, which Mono lacks, so
    /// MoveTo(PageUri) and GetLastNumber of a non-empty group are not run here.
    /// </summary>
    public class EnumeratorTests : IDisposable
    {
        /// <summary>
        /// The Guid in "N" form is 32 hex digits without hyphens, so separate runs do not share a
        /// folder.
        /// </summary>
        private readonly string m_Dir = Path.Combine(Path.GetTempPath(), "CadLibTests", Guid.NewGuid().ToString("N"));

        public EnumeratorTests()
        {
            Directory.CreateDirectory(m_Dir);
        }

        public void Dispose()
        {
            // The delete is recursive, so it also removes the pages and zips a test left behind.
            // xUnit builds a new instance for each test, so each test cleans up its own folder.
            Directory.Delete(m_Dir, true);
        }

        private void Touch(params string[] names)
        {
            foreach (string name in names)
                File.WriteAllBytes(Path.Combine(m_Dir, name), new byte[] { 1 });
        }

        private string MakeZip(params string[] entries)
        {
            string zip = Path.Combine(m_Dir, "Project.zip");
            // The archive must be disposed before the path is returned, because the zip's central
            // directory is written on dispose. Every call writes the same Project.zip.
            using (ZipArchive arch = new ZipArchive(File.Create(zip), ZipArchiveMode.Create))
            {
                foreach (string entry in entries)
                    using (Stream s = arch.CreateEntry(entry).Open())
                        s.WriteByte(1);
            }
            return zip;
        }

        [Fact]
        public void FileGroupsOfAFolderAreListedOnceEach()
        {
            // Plan.0001 and PLAN.0002 fall into one group regardless of case. Other.001a counts
            // because its extension starts with three digits. notes.txt and Plan.bak are not
            // pages, so there are two groups.
            Touch("Plan.0001", "PLAN.0002", "Other.001a", "notes.txt", "Plan.bak");

            var groups = new FileGroupEnumerator(m_Dir);

            Assert.Equal(2, groups.Count());
            Assert.True(groups.Contains("Plan"));
            Assert.True(groups.Contains("Other"));
            Assert.False(groups.Contains("Notes"));
        }

        [Fact]
        public void EmptyFolderHasNoGroupsAndNoPages()
        {
            var groups = new FileGroupEnumerator(m_Dir);
            var pages = new PageEnumerator(m_Dir, "Plan");

            // Current is null when there is nothing to point at, and GetLastNumber gives null for
            // an empty group.
            Assert.Null(groups.Current);
            Assert.Equal(0, groups.Count());
            Assert.Null(pages.Current);
            Assert.False(pages.MoveNext());
            Assert.Null(pages.GetLastNumber());
        }

        [Fact]
        public void MissingFolderIsReported()
        {
            string missing = Path.Combine(m_Dir, "missing");

            Assert.Throws<DirectoryNotFoundException>(() => new FileGroupEnumerator(missing));
            Assert.Throws<DirectoryNotFoundException>(() => new PageEnumerator(missing, "Plan"));
        }

        [Fact]
        public void PagesOfAGroupRunInPageOrder()
        {
            // Other.0003 belongs to another group and Plan.txt has no digits. That leaves three
            // pages, sorted .0001, .0002, .0010 whatever the order they were created in.
            Touch("Plan.0010", "Plan.0002", "Plan.0001", "Other.0003", "Plan.txt");

            var pages = new PageEnumerator(m_Dir, "Plan");

            Assert.Equal(3, pages.Count());
            Assert.Equal(".0001", pages.CurrentKey);
            Assert.True(pages.MoveNext());
            Assert.Equal(".0002", pages.CurrentKey);
            Assert.True(pages.MoveLast());
            Assert.False(pages.MoveNext());
            // For a folder, Current is the full path in lower case.
            Assert.Equal(Path.Combine(m_Dir, "plan.0010").ToLower(), pages.Current);
            Assert.True(pages.MoveTo(".0002"));
            Assert.True(pages.MovePrevious());
            Assert.Equal(".0001", pages.CurrentKey);
            // .0003 exists only under Other, so the move fails.
            Assert.False(pages.MoveTo(".0003"));
        }

        [Fact]
        public void ZipProjectListsTopLevelPagesAndGroups()
        {
            string zip = MakeZip("Plan.0002", "Plan.0001", "Other.0001", "sub/Plan.0003", "readme.txt");

            // The group name matches regardless of case. sub/Plan.0003 is not at the top level and
            // readme.txt has no digits, so two pages remain, and Current keeps each entry's own
            // case.
            var pages = new ZipPageEnumerator(zip, "plan");
            var groups = new ZipFileGroupEnumerator(zip);

            Assert.Equal(2, pages.Count());
            Assert.Equal("Plan.0001", pages.Current);
            Assert.True(pages.MoveNext());
            Assert.Equal("Plan.0002", pages.Current);
            Assert.False(pages.Contains(".0003"));
            Assert.Equal(2, groups.Count());
            Assert.True(groups.Contains("Plan"));
            Assert.True(groups.Contains("Other"));
        }

        [Fact]
        public void OpenZipProjectIsCopiedAndStaysOpen()
        {
            string zip = MakeZip("Plan.001");
            string copy = Path.Combine(m_Dir, "Copy.zip");
            var source = new ZipFileSource<object>(zip);
            source.Open();

            source.SaveToZip(copy);

            Assert.True(File.Exists(copy));
            // FileExists still answers after SaveToZip, which shows that copying does not close
            // the source.
            Assert.True(source.FileExists("Plan.001"));
            source.Close();
        }

        [Fact]
        public void Crc32GivesTheStandardCheckValue()
        {
            // The nine ASCII digits "123456789" are the usual CRC-32 check input.
            Assert.Equal(0xCBF43926u, Crc32.Crc32Algorithm.Compute(Encoding.ASCII.GetBytes("123456789")));
        }
    }
}
