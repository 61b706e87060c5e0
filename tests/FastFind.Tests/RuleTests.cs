using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Xunit;

namespace FastFind.Tests
{
    public class RuleTests
    {
        [Fact]
        public void Walk_lists_links_and_unicode_names_but_does_not_enter_links()
        {
            string a = TestEnv.Tree("dir/inner.txt", "שלום.txt");
            string link = Path.Combine(a, "loop");
            System.Diagnostics.Process.Start("ln", "-s \"" + a + "\" \"" + link + "\"").WaitForExit();
            var ix = Builder.Build(false, new[] { a + "/" }, null, null);
            var names = Enumerable.Range(0, ix.Count).Select(ix.GetName).OrderBy(n => n, StringComparer.Ordinal).ToArray();
            Assert.Equal(new[] { a, "dir", "inner.txt", "loop", "שלום.txt" }, names);
            Assert.True(ix.IsDir(Array.IndexOf(Enumerable.Range(0, ix.Count).Select(ix.GetName).ToArray(), "loop")));
        }

        [Fact]
        public void Stem_and_exact_name_rules()
        {
            var ix = new Index();
            int root = ix.Add("C:", -1, true);
            foreach (var n in new[] { "report", "report.txt", "report.", "report.tar.gz", "Report.DOC", "reports.txt" }) ix.Add(n, root, false);
            ix.Off[ix.Count] = ix.BlobLen;
            var r = Searcher.Run(ix, "  \"report\" ", true, null);
            Assert.Equal(new[] { "report", "report.txt", "Report.DOC" }, r.Items.Select(ix.GetName).ToArray());
            Assert.Equal(@"C:\", ix.GetPath(root));
            Assert.Equal(@"C:\report", ix.GetPath(1));
            Assert.Empty(Searcher.Run(ix, "   ", false, null).Items);
            // every term must be in the name, the longest is scanned
            Assert.Equal(new[] { "report.tar.gz" }, Searcher.Run(ix, "gz rep", false, null).Items.Select(ix.GetName));
        }

        [Fact]
        public void Scope_mask_takes_the_folders_and_everything_below()
        {
            var ix = new Index();
            int c = ix.Add("C:", -1, true), x = ix.Add("x", c, true), y = ix.Add("y", x, true), z = ix.Add("z", c, true);
            int f = ix.Add("f", y, false);
            ix.Off[ix.Count] = ix.BlobLen;
            var m = Searcher.BuildMask(ix, new List<string> { @"c:\X", "C:/missing" }, out int missing);
            Assert.Equal(1, missing);
            Assert.Equal(new byte[] { 2, 1, 1, 2, 1, 0 }, m);
            Assert.Equal(new[] { f }, Searcher.Run(ix, "f", false, m).Items);
        }

        [Fact]
        public void Parse_link()
        {
            Assert.Equal(new[] { "a b", "c.txt" }, Searcher.ParseLink("https://host.com/a%20b/./c.txt?q=1#top"));
            Assert.Equal(new[] { "server", "share", "x" }, Searcher.ParseLink(@"file://server/share\x#1"));
            Assert.Equal(new[] { "dir", "f.txt" }, Searcher.ParseLink(@"C:\dir\..\f.txt"));
            Assert.Empty(Searcher.ParseLink("http://hostonly"));
        }

        [Fact]
        public void Index_save_load_and_damaged_cache()
        {
            string file = Path.Combine(TestEnv.Tree(), "i.bin");
            var ix = new Index();
            int c = ix.Add("C:", -1, true);
            ix.Add("ünï.txt", c, false);
            ix.Off[ix.Count] = ix.BlobLen;
            ix.Save(file);
            var back = Index.Load(file);
            Assert.Equal(2, back.Count);
            Assert.Equal(@"C:\ünï.txt", back.GetPath(1));
            Assert.Equal(ix.Built, back.Built);
            Assert.Equal(1, back.Add("more", 0, true) - 1);

            var bytes = File.ReadAllBytes(file);
            File.WriteAllBytes(file, bytes.Take(bytes.Length - 3).ToArray());
            Assert.Null(Index.Load(file));
            bytes[0] ^= 1;
            File.WriteAllBytes(file, bytes);
            Assert.Null(Index.Load(file));
            Assert.Null(Index.Load(file + ".none"));
        }

        [Fact]
        public void Settings_load_and_save()
        {
            string file = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FastFind", "settings.txt");
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            File.WriteAllLines(file, new[] { "drives=C:;;D:", "refresh=yes", "last=Work", "=x", "junk", "scope=Work|C:\\a||C:\\b", "scope=|C:\\c" });
            var s = Settings.Load();
            Assert.Equal(new[] { "C:", "D:" }, s.Drives);
            Assert.False(s.RefreshOnStart);
            Assert.Equal("Work", s.Last);
            Assert.Single(s.Scopes);
            Assert.Equal(new[] { @"C:\a", @"C:\b" }, s.Scopes[0].Folders);

            s.RefreshOnStart = true;
            s.Scopes[0].Name = "a|b";
            s.Save();
            var back = Settings.Load();
            Assert.True(back.RefreshOnStart);
            Assert.Equal("a b", back.Scopes[0].Name);
            File.Delete(file);
        }
    }
}
