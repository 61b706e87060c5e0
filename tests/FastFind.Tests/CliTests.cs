using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Xunit;

namespace FastFind.Tests
{
    public class CliTests
    {
        /// <summary>Runs FastFind.exe the way a user does, under the same runtime, and returns its lines.</summary>
        static string[] Run(params string[] args)
        {
            var psi = new ProcessStartInfo("mono", "\"" + typeof(Index).Assembly.Location + "\" " + string.Join(" ", args.Select(a => "\"" + a + "\"")))
            { UseShellExecute = false, WorkingDirectory = TestEnv.Root, RedirectStandardOutput = true, StandardOutputEncoding = System.Text.Encoding.UTF8 };
            using (var p = Process.Start(psi))
            {
                string o = p.StandardOutput.ReadToEnd();
                p.WaitForExit();
                Assert.Equal(0, p.ExitCode);
                return o.Split(new[] { '\n' }, StringSplitOptions.RemoveEmptyEntries);
            }
        }

        [Fact]
        public void Walks_the_roots_and_prints_hits_ranked()
        {
            string a = TestEnv.Tree("old_report.txt", "reportage.txt", "reports/", "deep/report.txt");
            string b = TestEnv.Tree("Report.doc");
            var o = Run("--cli", "report", "--roots", a + ";" + b);
            Assert.Matches(@"^index: 8 entries via walk", o[0]);
            Assert.StartsWith("query: report  exact=False  ->  5 results", o[1]);
            // name or stem first, then name starts (shorter first), then the rest
            Assert.Equal(new[] { "    " + a + @"\deep\report.txt", "    " + b + @"\Report.doc", "[D] " + a + @"\reports",
                                 "    " + a + @"\reportage.txt", "    " + a + @"\old_report.txt" },
                         o.Skip(2).Select(l => l.Substring(2)).ToArray());
            Assert.Equal(2 + 2, Run("--cli", "report", "--roots", a + ";" + b, "--max", "2").Length);
        }

        [Fact]
        public void Exact_and_scope()
        {
            // Scope folders are found by the names of the index entries, so the root is given by a
            // relative name here: a Linux root's own name holds slashes.
            string a = Path.GetFileName(TestEnv.Tree("in/report.txt", "in/report.tar.gz", "in/reports.txt", "out/report.txt"));
            var o = Run("--cli", "report", "--exact", "--roots", a, "--scope", a + @"\in;" + a + @"\gone");
            Assert.Matches(@"^scope mask in \d+ ms, missing folders: 1$", o[1]);
            Assert.StartsWith("query: report  exact=True  ->  1 results", o[2]);
            Assert.Equal("note: חיפוש מדויק", o[3]);
            Assert.EndsWith(@"\in\report.txt", o[4]);
        }

        [Fact]
        public void Without_roots_the_cached_index_is_loaded()
        {
            string a = TestEnv.Tree("cached_one.txt");
            Builder.Build(false, new[] { a }, null, null).Save(TestEnv.Cache);
            var o = Run("--cli", "cached_one");
            Assert.Matches(@"^index: 2 entries via cache", o[0]);
            Assert.EndsWith(@"\cached_one.txt", o[2]);
        }

        [Fact]
        public void Link_mode_finds_the_name_other_extensions_folders_and_new_files()
        {
            string a = TestEnv.Tree("docs/sub/plan.txt", "docs/sub/plan.pdf", "other/plan.txt", "docs/empty/");
            var ix = Builder.Build(false, new[] { a }, null, null);

            var r = Searcher.Run(ix, "http://host/docs/sub/plan.txt?x=1", false, null);
            Assert.True(r.LinkMode);
            Assert.Equal(@"\docs\sub\plan.txt", ix.GetPath(r.Items[0]).Substring(a.Length));
            Assert.Equal(@"\other\plan.txt", ix.GetPath(r.Items[1]).Substring(a.Length));
            Assert.Equal(@"\docs\sub\plan.pdf", ix.GetPath(r.Items[2]).Substring(a.Length));
            Assert.Contains("ואחריו אותו שם", r.Note);

            r = Searcher.Run(ix, "docs/sub/plan.doc", false, null);
            Assert.Equal(3, r.Items.Length);
            Assert.Contains("בסיומת אחרת", r.Note);

            r = Searcher.Run(ix, "docs/empty/nothing.zz", true, null);
            Assert.Equal(new[] { "empty", "docs" }, r.Items.Select(ix.GetName).ToArray());
            Assert.Contains("מוצגות התיקיות", r.Note);

            // a file made after the index was built is found on disk and added to the index
            File.WriteAllText(Path.Combine(a, "docs", "empty", "fresh.txt"), "");
            int before = ix.Count;
            r = Searcher.Run(ix, "docs/empty/fresh.txt", false, null);
            Assert.Contains("בדיסק", r.Note);
            Assert.Equal(before + 1, ix.Count);
            Assert.Equal(a + @"\docs\empty\fresh.txt", ix.GetPath(r.Items[0]));
            Assert.False(ix.IsDir(r.Items[0]));
        }
    }
}
