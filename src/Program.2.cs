/*
 * Starts the program in one of two modes: a console mode chosen by "--cli", which loads or builds
 * an index, optionally builds a scope mask, and prints timings and the top hits; or the search
 * window, given the first argument as its initial query text.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Text;
using System.Windows.Forms;

namespace FastFind
{
    static class Program
    {
        /// <summary>fastfind --cli &lt;query&gt; [--exact] [--roots a;b] [--scope a;b] [--max n]   prints timings + top hits (testing)</summary>
        [STAThread]
        static int Main(string[] args)
        {
            // The console path returns before any DPI or visual-style setup, which only the window
            // needs.
            if (args.Length > 0 && args[0] == "--cli") return Cli(args);
            Native.SetProcessDPIAware();
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            Application.Run(new MainForm(args.Length > 0 ? args[0] : null));
            return 0;
        }

        static int Cli(string[] args)
        {
            Console.OutputEncoding = new UTF8Encoding(false);
            string q = args.Length > 1 ? args[1] : "";
            bool exact = false;
            string[] roots = null;
            int max = 15;
            string scope = null;
            // Options are read from the third argument on; unknown words are ignored, and an
            // option missing its value is skipped.
            for (int i = 2; i < args.Length; i++)
            {
                if (args[i] == "--exact") exact = true;
                else if (args[i] == "--roots" && i + 1 < args.Length) roots = args[++i].Split(';');
                else if (args[i] == "--scope" && i + 1 < args.Length) scope = args[++i];
                else if (args[i] == "--max" && i + 1 < args.Length) max = int.Parse(args[++i]);
            }
            string cache = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                        "FastFind", "index.bin");
            var sw = Stopwatch.StartNew();
            // Explicit roots skip the cache and are never saved to it, so a partial index does not
            // replace the full cached one.
            Index ix = roots == null ? Index.Load(cache) : null;
            string src = "cache";
            if (ix == null)
            {
                ix = Builder.Build(Builder.IsElevated(), roots, null, null);
                src = ix.FromMft ? "mft" : "walk";
                if (roots == null) ix.Save(cache);
            }
            // The time shown covers either loading the cache or the whole build.
            Console.WriteLine("index: {0:N0} entries via {1} in {2:0.00}s", ix.Count, src, sw.Elapsed.TotalSeconds);
            // --scope "a;b" builds a bitmask of every entry under those folders for the search to use.
            Stopwatch swm = null;
            byte[] mask = null;
            int maskMissing = 0;
            if (scope != null)
            {
                swm = Stopwatch.StartNew();
                mask = Searcher.BuildMask(ix, new List<string>(scope.Split(';')), out maskMissing);
                Console.WriteLine("scope mask in {0:0} ms, missing folders: {1}",
                    swm.Elapsed.TotalMilliseconds, maskMissing);
            }
            // The first run is untimed warm-up; only the second run's time is printed.
            Searcher.Run(ix, q, exact, mask);
            // warm query (what the user experiences ~ every keystroke)
            var r = Searcher.Run(ix, q, exact, mask);
            Console.WriteLine("query: {0}  exact={1}  ->  {2:N0} results in {3:0.0} ms", q, exact, r.Items.Length, r.Ms);
            if (r.Note.Length > 0) Console.WriteLine("note: " + r.Note);
            // At most max hits are printed, 15 by default, with folders marked "[D]".
            for (int i = 0; i < r.Items.Length && i < max; i++)
                Console.WriteLine("  " + (ix.IsDir(r.Items[i]) ? "[D] " : "    ") + ix.GetPath(r.Items[i]));
            return 0;
        }
    }
}
