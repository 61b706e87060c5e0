/*
 * Runs searches over an Index of named entries linked by parent ids and returns a SearchResult
 * with matching ids, the elapsed milliseconds and a note. Run trims the query and chooses a mode:
 * text with a slash or backslash goes to link mode, exact queries to whole-name or stem matching,
 * and all others to a multi-term substring scan. An optional mask from BuildMask limits every mode
 * to a scope, where 1 marks an entry in scope. Most scans split the id range into chunks that run
 * in parallel. Link mode can also check the real disk and add found entries to the index under a
 * lock on the index.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;

namespace FastFind
{
    internal static class Searcher
    {
        public static SearchResult Run(Index ix, string query, bool exact, byte[] mask)
        {
            Stopwatch sw = Stopwatch.StartNew();
            SearchResult r = new SearchResult();
            r.Ix = ix;
            // Trims whitespace, then surrounding quotes, then whitespace again, so ` "a b" `
            // becomes `a b`. An empty query returns an empty result that still carries a timing.
            string q = query == null ? "" : query.Trim().Trim('"', '\'').Trim();
            if (q.Length > 0)
            {
                // Any slash or backslash selects link mode, even when exact is set.
                if (q.IndexOf('/') >= 0 || q.IndexOf('\\') >= 0)
                {
                    r.LinkMode = true;
                    RunLink(ix, q, exact, r, mask);
                }
                else if (exact) RunExact(ix, q, r, mask);
                else RunSub(ix, q, r, mask);
            }
            // The time covers the whole search, including any disk probing done in link mode.
            r.Ms = sw.Elapsed.TotalMilliseconds;
            return r;
        }

        // ---------------------------------------------------- scan plumbing

        // Run 'pred' over entries [0, Limit) in parallel; returns matching ids (unsorted).
        private static int[] ScanEntries(Index ix, Func<int, bool> pred, byte[] mask)
        {
            int n = Limit(ix, mask);
            // There are four chunks per processor. Bounds are computed in long to avoid overflow:
            // with n=10 and 4 chunks the ranges are [0,2), [2,5), [5,7) and [7,10).
            int chunks = Environment.ProcessorCount * 4;
            List<int>[] results = new List<int>[chunks];
            Parallel.For(0, chunks, delegate(int c)
            {
                int lo = (int)((long)n * c / chunks), hi = (int)((long)n * (c + 1) / chunks);
                List<int> mine = new List<int>();
                for (int i = lo; i < hi; i++)
                {
                    // Only entries marked 1 pass; 0 and 2 are skipped.
                    if (mask != null && mask[i] != 1) continue;
                    if (pred(i)) mine.Add(i);
                }
                // Each chunk writes only its own slot, so no locking is needed. Concat joins the
                // chunks in order, so ids come out ascending.
                results[c] = mine;
            });
            return Concat(results);
        }

        private static int Limit(Index ix, byte[] mask)
        {
            // The mask's last cell is a sentinel, so it covers ids only up to Length-2.
            return mask == null ? ix.Count : Math.Min(ix.Count, mask.Length - 1);
        }

        /// <summary>
        /// Ids created after the mask was built lie past its coverage. The walk climbs parents
        /// until it reaches a covered id and uses that id's verdict; it returns false if it runs
        /// off the top.
        /// </summary>
        private static bool InMask(Index ix, int id, byte[] mask)
        {
            if (mask == null) return true;
            while (id >= 0 && id >= mask.Length - 1) id = ix.Parent[id];
            return id >= 0 && mask[id] == 1;
        }

        // Direct child of 'parent' named exactly 'name' (case-insensitive), or -1.
        private static int Child(Index ix, int parent, string name)
        {
            // Roots are found with a sequential scan. Other lookups use an unmasked parallel scan,
            // where the first hit is the lowest matching id.
            byte[] nm = Index.FoldBytes(name);
            if (parent < 0)
            {
                for (int i = 0; i < ix.Count; i++)
                    if (ix.Parent[i] < 0 && ix.NameEq(i, nm)) return i;
                return -1;
            }
            int[] hits = ScanEntries(ix, delegate(int i) { return ix.Parent[i] == parent && ix.NameEq(i, nm); }, null);
            return hits.Length > 0 ? hits[0] : -1;
        }

        /// <summary>
        /// The lock serializes additions to the index. Each of the first n segments is looked up
        /// under cur and added if missing. Only the final segment is added with false when
        /// lastIsFile is set; the rest get true. The method returns the deepest id.
        /// </summary>
        private static int Extend(Index ix, int cur, string[] rest, int n, bool lastIsFile)
        {
            lock (ix)
            {
                for (int k = 0; k < n; k++)
                {
                    int c = Child(ix, cur, rest[k]);
                    if (c < 0) c = ix.Add(rest[k], cur, !(lastIsFile && k == n - 1));
                    cur = c;
                }
                return cur;
            }
        }

        // ---------------------------------------------------- stale-index probe
        // walks the remaining link segments down the real disk, adds what exists to the index below
        // baseId and files the deepest existing entry as a file or folder hit.
        // Returns how many leading segments existed.
        private static int Probe(Index ix, int baseId, string basePath, string[] rest, byte[] mask,
                                 List<int> files, List<int> folders)
        {
            // Segments are checked one by one on disk; an invalid path character ends the walk.
            // Only the last segment is tested as a file, and every earlier one must be an existing
            // directory.
            if (rest.Length == 0) return 0;
            string cur = basePath;
            int matched = 0;
            bool fileMatched = false;
            for (int k = 0; k < rest.Length; k++)
            {
                string p;
                try { p = Path.Combine(cur, rest[k]); } catch { break; }
                if (k == rest.Length - 1 && File.Exists(p)) { fileMatched = true; matched = k + 1; break; }
                if (!Directory.Exists(p)) break;
                cur = p; matched = k + 1;
            }
            // Nothing existed, so nothing is added.
            if (matched == 0) return 0;
            int id = Extend(ix, baseId, rest, matched, fileMatched);
            // Entries are already added even if the result falls out of scope and 0 is returned.
            if (id < 0 || !InMask(ix, id, mask)) return 0;
            // A file, or a directory that matches the whole link, goes to files. A partial match
            // goes to folders: for rest [a, b, c.txt] with only a and b on disk, b is filed as a
            // folder and 2 is returned.
            List<int> bucket = fileMatched ? files : (matched == rest.Length ? files : folders);
            if (!bucket.Contains(id)) bucket.Add(id);
            return matched;
        }

        private static bool IsAbsolute(string q, out string path)
        {
            path = q.Trim();
            // A file: URI is turned into its local path; a URI that fails to parse is not treated
            // as absolute.
            if (path.StartsWith("file:", StringComparison.OrdinalIgnoreCase))
            {
                try { path = new Uri(path).LocalPath; } catch { return false; }
            }
            path = path.Replace('/', '\\');
            // Requires drive form such as "C:\" after slashes are turned into backslashes.
            return path.Length >= 3 && char.IsLetter(path[0]) && path[1] == ':' && path[2] == '\\';
        }

        // ---------------------------------------------------- scope mask

        public static byte[] BuildMask(Index ix, List<string> folders, out int missing)
        {
            missing = 0;
            // Cell values: 0 means undecided, 1 in scope, 2 out of scope.
            byte[] mask = new byte[ix.Count + 1];   // +1: sentinel at [Count] so in-scope walks stop
            foreach (string f in folders)
            {
                int id = Resolve(ix, f);
                // Folders that cannot be found are counted in missing rather than failing.
                if (id >= 0) mask[id] = 1; else missing++;
            }
            // downward closure (a directory below an included one is in scope too).
            // Parents have lower ids, so while scanning ascending everything above i is already
            // final: walk up until hitting a known verdict (1/2) or the top, then stamp the whole
            // chain with the answer we learned — O(N) total instead of O(N * depth).
            int[] chain = new int[600];
            // Example: folder 5 is selected and entry 9 has parent 7, whose parent is 5. The walk
            // 9→7→5 meets verdict 1, so 7 and 9 are stamped 1. A chain that reaches a root without
            // a verdict is stamped 2.
            for (int i = 0; i < ix.Count; i++)
            {
                if (mask[i] != 0) continue;
                int cnt = 0, cur = i;
                byte v = 2;
                while (cur >= 0 && cnt < chain.Length)
                {
                    if (mask[cur] != 0) { v = mask[cur]; break; }
                    chain[cnt++] = cur; cur = ix.Parent[cur];
                }
                while (cnt > 0) mask[chain[--cnt]] = v;
            }
            return mask;
        }

        private static int Resolve(Index ix, string folder)
        {
            // Both separators split the text and empty pieces are dropped. The first segment must
            // match a root entry and each later one a child of the previous. The lowest matching
            // id wins, and -1 is returned as soon as a segment is missing.
            string[] segs = folder.Split(new char[] { '\\', '/' }, StringSplitOptions.RemoveEmptyEntries);
            if (segs.Length == 0) return -1;
            int cur = -1;
            byte[] s0 = Index.FoldBytes(segs[0]);
            for (int i = 0; i < ix.Count; i++)
            {
                if (ix.Parent[i] < 0 && ix.NameEq(i, s0)) { cur = i; break; }
            }
            for (int s = 1; s < segs.Length && cur >= 0; s++)
            {
                byte[] sb = Index.FoldBytes(segs[s]);
                int c = cur;
                int[] hits = ScanEntries(ix, delegate(int i) { return ix.Parent[i] == c && ix.NameEq(i, sb); }, null);
                cur = hits.Length > 0 ? hits[0] : -1;
            }
            return cur;
        }

        private static int[] Concat(List<int>[] lists)
        {
            int tot = 0;
            foreach (List<int> l in lists) tot += l.Count;
            int[] r = new int[tot];
            int at = 0;
            foreach (List<int> l in lists) { l.CopyTo(r, at); at += l.Count; }
            return r;
        }

        // ---------------------------------------------------- substring

        private static unsafe void RunSub(Index ix, string q, SearchResult r, byte[] mask)
        {
            // The query splits on spaces into folded terms. Because Run trimmed the query, there
            // is at least one term. The longest term, the first on ties, is the primary and is
            // searched directly in the name bytes; the other terms are checked only on entries the
            // primary hits.
            string[] parts = q.Split(new char[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            byte[][] terms = new byte[parts.Length][];
            int pi = 0;
            for (int i = 0; i < parts.Length; i++)
            {
                terms[i] = Index.FoldBytes(parts[i]);
                if (terms[i].Length > terms[pi].Length) pi = i;
            }
            byte[] prim = terms[pi];

            int n = Limit(ix, mask);
            int chunks = Environment.ProcessorCount * 4;
            List<int>[] results = new List<int>[chunks];
            Parallel.For(0, chunks, delegate(int c)
            {
                int lo = (int)((long)n * c / chunks), hi = (int)((long)n * (c + 1) / chunks);
                List<int> mine = new List<int>();
                results[c] = mine;
                if (lo >= hi) return;
                int pl = prim.Length;
                // Blob holds the names back to back, and Off[i] is where entry i starts, so
                // Off[i+1] ends it. Fold maps each byte to its folded form, matching the already
                // folded terms.
                fixed (byte* blobP = ix.Blob, foldP = Index.Fold, pat = prim)
                fixed (int* offP = ix.Off)
                {
                    int p = offP[lo];
                    // The last start position where the primary still fits before this chunk's
                    // byte range ends.
                    int upper = offP[hi] - pl;
                    int idx = lo;
                    byte first = pat[0];
                    while (p <= upper)
                    {
                        if (foldP[blobP[p]] != first) { p++; continue; }
                        int m = 1;
                        while (m < pl && foldP[blobP[p + m]] == pat[m]) m++;
                        if (m < pl) { p++; continue; }
                        // match at p: find containing entry + check remaining terms (of that entry only)
                        while (offP[idx + 1] <= p) idx++;
                        bool ok = mask == null || mask[idx] == 1;
                        for (int t = 0; t < terms.Length && ok; t++)
                        {
                            if (t == pi) continue;
                            if (!ix.Contains(idx, terms[t])) ok = false;
                        }
                        if (ok) mine.Add(idx);
                        // Jumping to the next entry's start adds each entry at most once.
                        p = offP[idx + 1];   // any later match belongs to a later entry
                    }
                }
            });
            int[] all = Concat(results);

            // rank: exact-ish name start first, then shorter names
            if (all.Length > 1 && all.Length <= 200000)
            {
                byte[] full = Index.FoldBytes(q);
                long[] key = new long[all.Length];
                for (int i = 0; i < all.Length; i++)
                {
                    int id = all[i];
                    int rank = ix.NameEq(id, full) || ix.StemEq(id, full) ? 0 : (ix.StartsWith(id, prim) ? 1 : 2);
                    // The key holds the rank in bits 52 and up, the name length capped at 1023
                    // from bit 40, and the scan position in the low 32 bits, so ties keep scan
                    // order. For rank 1, length 8 and position 3 the key is (1<<52)|(8<<40)|3. The
                    // sort reorders ids along with their keys.
                    key[i] = ((long)rank << 52) | ((long)Math.Min(ix.NameLen(id), 1023) << 40) | (uint)i;
                }
                Array.Sort(key, all);
            }
            r.Items = all;
        }

        // ---------------------------------------------------- exact name

        private static void RunExact(Index ix, string q, SearchResult r, byte[] mask)
        {
            // The whole query, spaces included, must equal the folded name or stem.
            byte[] full = Index.FoldBytes(q);
            r.Items = ScanEntries(ix, delegate(int i) { return ix.NameEq(i, full) || ix.StemEq(i, full); }, mask);
            r.Note = "חיפוש מדויק";
        }

        // how many consecutive ancestors (starting at segs[j], walking up) match each entry
        private static int Chain(Index ix, int i, byte[][] segs, int j)
        {
            // Example: for entry a/b/x with segs [a, b] and j=1, the walk matches b, then a, and
            // returns 2.
            int cur = ix.Parent[i];
            int d = 0;
            while (j >= 0 && cur >= 0 && ix.NameEq(cur, segs[j]))
            {
                d++; j--; cur = ix.Parent[cur];
            }
            return d;
        }

        private static void SortByChain(Index ix, int[] items, byte[][] dirs)
        {
            if (items.Length < 2) return;
            long[] key = new long[items.Length];
            for (int i = 0; i < items.Length; i++)
                key[i] = ((long)(1000 - Chain(ix, items[i], dirs, dirs.Length - 1)) << 32) | (uint)i;
            Array.Sort(key, items);
        }

        // ---------------------------------------------------- link mode

        // link text -> segments; the HOST is dropped unless it is a file:// host (first segment is
        // then that host alone, e.g. "file://server/share" keeps "server").
        public static string[] ParseLink(string q)
        {
            string path = q;
            bool scheme = false;
            bool fileScheme = false;
            // A scheme counts only when "://" starts at index 1 to 9. For other schemes the host
            // is dropped and the path starts at its first slash, or is empty if there is none.
            int sc = path.IndexOf("://", StringComparison.Ordinal);
            if (sc > 0 && sc < 10)                               // scheme present
            {
                scheme = true;
                fileScheme = path.StartsWith("file:", StringComparison.OrdinalIgnoreCase);
                path = path.Substring(sc + 3);
                if (!fileScheme)
                {
                    int slash = path.IndexOf('/');
                    path = slash < 0 ? "" : path.Substring(slash);   // drop host
                }
            }
            int qm = path.IndexOf('?');
            // The query part is always cut, the fragment only when a scheme was present.
            // Percent-decoding is attempted and the raw text is kept if it fails.
            if (qm >= 0) path = path.Substring(0, qm);
            if (scheme)
            {
                int hm = path.IndexOf('#');
                if (hm >= 0) path = path.Substring(0, hm);
            }
            try { path = Uri.UnescapeDataString(path); } catch { }

            List<string> segs = new List<string>();
            foreach (string s0 in path.Split(new char[] { '/', '\\' }))
            {
                string s = s0.Trim();
                if (s.Length == 0 || s == "." || s == "..") continue;
                if (s.Length == 2 && s[1] == ':') continue;
                segs.Add(s);
            }
            return segs.ToArray();
        }

        private static void RunLink(Index ix, string q, bool exact, SearchResult r, byte[] mask)
        {
            string[] segs = ParseLink(q);
            if (segs.Length == 0) { r.Note = "קישור ריק"; return; }

            string last = segs[segs.Length - 1];
            int dot = last.LastIndexOf('.');
            // The stem is the text before the last dot unless the dot is first: "r.v2.pdf" gives
            // "r.v2", while ".cfg" stays whole.
            string stem = dot > 0 ? last.Substring(0, dot) : last;

            byte[] lastB = Index.FoldBytes(last), stemB = Index.FoldBytes(stem);
            byte[][] dirs = new byte[segs.Length - 1][];
            for (int i = 0; i < dirs.Length; i++) dirs[i] = Index.FoldBytes(segs[i]);

            // exactH holds entries named exactly like the last segment. sameStem holds the others
            // whose stem or whole name equals the stem, for example "r.docx" or a folder "r" for
            // "r.pdf".
            int[] exactH = ScanEntries(ix, delegate(int i) { return ix.NameEq(i, lastB); }, mask);
            int[] sameStem = ScanEntries(ix, delegate(int i)
            { return !ix.NameEq(i, lastB) && (ix.StemEq(i, stemB) || ix.NameEq(i, stemB)); }, mask);

            SortByChain(ix, exactH, dirs);
            SortByChain(ix, sameStem, dirs);

            // Folders named like any directory segment are gathered only when there is no exact
            // hit and the link has directory segments.
            int[] folders = exactH.Length > 0 || dirs.Length == 0 ? new int[0]
                : ScanEntries(ix, delegate(int i)
                  {
                      if (!ix.IsDir(i)) return false;
                      for (int d = 0; d < dirs.Length; d++) if (ix.NameEq(i, dirs[d])) return true;
                      return false;
                  }, mask);
            if (folders.Length > 1)
            {
                // rank: deepest placement in the link chain first (most segments matched by ancestors)
                long[] key = new long[folders.Length];
                for (int i = 0; i < folders.Length; i++)
                {
                    int best = 0;
                    for (int d = dirs.Length - 1; d >= 0; d--)
                    {
                        if (!ix.NameEq(folders[i], dirs[d])) continue;
                        int c = 1 + Chain(ix, folders[i], dirs, d - 1);
                        // Example: with dirs [x, y, z], a folder named z (d=2) under y under x
                        // gives c=3, which equals d+1, so the score is 3*4096+2048+2 = 14338.
                        // Subtracting it from int.MaxValue puts the highest score first.
                        int score = c * 4096 + (c == d + 1 ? 2048 : 0) + d;
                        if (score > best) best = score;
                    }
                    key[i] = ((long)(int.MaxValue - best) << 32) | (uint)i;
                }
                Array.Sort(key, folders);
            }

            List<int> verFiles = new List<int>();
            List<int> verFolders = new List<int>();
            // no entry carries the link's name: check the real disk, the absolute path first, then the
            // rest of the link below up to 30 of the matching folders.
            if (exactH.Length == 0)
            {
                string abs;
                if (IsAbsolute(q, out abs))
                {
                    // An absolute path needs a drive plus at least one more segment, and the drive
                    // must be a root entry in the index.
                    string[] ap = abs.Split(new char[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
                    int drive = ap.Length > 1 ? Child(ix, -1, ap[0]) : -1;
                    if (drive >= 0)
                    {
                        string[] rest = new string[ap.Length - 1];
                        Array.Copy(ap, 1, rest, 0, rest.Length);
                        Probe(ix, drive, ap[0] + "\\", rest, mask, verFiles, verFolders);
                    }
                }
                List<long> keys = new List<long>();
                List<int> tmp = new List<int>();
                // Folder probing runs only if the absolute probe found nothing, and only over the
                // 30 best-ranked folders.
                int many = verFiles.Count + verFolders.Count > 0 ? 0 : Math.Min(folders.Length, 30);
                for (int pi = 0; pi < many; pi++)
                {
                    for (int d = 0; d < dirs.Length; d++)
                    {
                        if (!ix.NameEq(folders[pi], dirs[d])) continue;
                        string basePath = ix.GetPath(folders[pi]);
                        // The probe continues the link below the position d where this folder's
                        // name matched.
                        string[] rest = new string[segs.Length - d - 1];
                        Array.Copy(segs, d + 1, rest, 0, rest.Length);
                        tmp.Clear();
                        // Files found go straight to verFiles. For folders the key is 1000 minus
                        // matched, then insertion order, then the folder id in the low 32 bits, so
                        // sorting puts the deepest matches first.
                        int matched = Probe(ix, folders[pi], basePath, rest, mask, verFiles, tmp);
                        if (tmp.Count > 0)
                            keys.Add(((long)(1000 - matched) << 40) | ((long)keys.Count << 32) | (uint)tmp[0]);
                    }
                }
                keys.Sort();
                foreach (long k in keys)
                {
                    int id = (int)(uint)k;
                    if (!verFolders.Contains(id)) verFolders.Add(id);
                }
            }
            // --- result assembly ------------------------------------------------
            // files verified on disk go first, followed by the same-stem matches.
            if (verFiles.Count > 0)
            {
                // Priority order: files verified on disk, then index name or stem hits, then
                // folders.
                int[] items = new int[verFiles.Count + sameStem.Length];
                verFiles.CopyTo(items, 0);
                sameStem.CopyTo(items, verFiles.Count);
                r.Items = items;
                r.Note = "קישור: נמצא " + last + " בדיסק (חדש – נוצר אחרי בניית האינדקס)";
                return;
            }
            if (exactH.Length + sameStem.Length > 0)
            {
                int[] items = new int[exactH.Length + sameStem.Length];
                exactH.CopyTo(items, 0);
                sameStem.CopyTo(items, exactH.Length);
                r.Items = items;
                r.Note = exactH.Length > 0
                    ? "קישור: נמצא " + last + (sameStem.Length > 0 ? " (ואחריו אותו שם בסיומות אחרות)" : "")
                    : "קישור: " + last + " לא נמצא, מוצגים קבצים בשם " + stem + " בסיומת אחרת";
                return;
            }

            if (verFolders.Count > 0)
            {
                // the path existed but the leaf is new on disk: put the verified folders ahead of
                // directory-name guesses so the real answer is visible without scrolling
                HashSet<int> have = new HashSet<int>(verFolders);
                List<int> rest2 = new List<int>(verFolders);
                foreach (int f in folders) if (!have.Contains(f)) rest2.Add(f);
                folders = rest2.ToArray();
            }
            // In non-exact mode, any entry whose name contains the stem is added after the
            // folders.
            int[] sameStemL = exact ? new int[0] : ScanEntries(ix, delegate(int i) { return ix.Contains(i, stemB); }, mask);

            int[] outp = new int[folders.Length + sameStemL.Length];
            folders.CopyTo(outp, 0);
            sameStemL.CopyTo(outp, folders.Length);
            r.Items = outp;
            // The note reports what was shown: folders from the link, similar names, or neither.
            if (folders.Length > 0)
                r.Note = "קישור: " + last + " לא נמצא – מוצגות התיקיות מהקישור ("
                       + string.Join(" / ", segs, 0, segs.Length - 1) + ")"
                       + (sameStemL.Length > 0 ? " ואחריהן שמות דומים" : "");
            else if (sameStemL.Length > 0)
                r.Note = "קישור: " + last + " לא נמצא – מוצגים קבצים בשם דומה";
            else
                r.Note = "קישור: לא נמצא הקובץ " + last + " וגם לא התיקיות שבקישור";
        }
    }
}
