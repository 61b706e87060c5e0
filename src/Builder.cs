/*
 * Builds an in-memory Index of file and directory names, either under explicit directory roots or
 * across every ready fixed drive, optionally limited to a drive-letter filter. On NTFS drives,
 * when the process is elevated, ScanMft reads the volume's USN enumeration and resolves parents
 * only after every record is seen. If that scan throws, the index is rolled back and Walk lists
 * the drive with several threads instead; a non-elevated run or a non-NTFS drive also uses Walk.
 * Both paths append through Index.Add and report the running entry count to the progress callback.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Principal;
using System.Text;
using System.Threading;

namespace FastFind {
    static class Builder {
        /// <summary>
        /// Returns false instead of throwing if the identity or role lookup fails.
        /// </summary>
        public static bool IsElevated() {
            try { return new WindowsPrincipal(WindowsIdentity.GetCurrent()).IsInRole(WindowsBuiltInRole.Administrator); }
            catch { return false; }
        }

        // roots == null -> all fixed NTFS/other volumes ; else explicit directory roots
        public static Index Build(bool elevated, string[] roots, List<string> drives, Action<int> progress) {
            var ix = new Index();
            if (roots != null) {
                foreach (var r in roots) {
                    // Trailing separators are stripped so the backslash joins in Walk do not
                    // double them; for example C:\Data\ becomes C:\Data.
                    string rp = r.TrimEnd('\\', '/');
                    // Roots get parent -1, which ends the chain in GetPath.
                    int ri = ix.Add(rp, -1, true);
                    Walk(ix, ri, rp, progress);
                }
                // Keeps Off[Count] equal to BlobLen so the last entry's NameLen and the Count + 1
                // offsets written by Save are valid.
                ix.Off[ix.Count] = ix.BlobLen;
                ix.Built = DateTime.Now;
                return ix;
            }
            foreach (var di in DriveInfo.GetDrives()) {
                // Any exception for one drive is swallowed so the remaining drives are still
                // indexed.
                try {
                    if (di.DriveType != DriveType.Fixed || !di.IsReady) continue;
                    // DriveInfo names look like C:\, and the first two characters serve as both
                    // the root name and the filter key.
                    string letter = di.Name.Substring(0, 2);
                    // A null or empty filter selects all fixed drives; matching ignores case, so
                    // c: selects C:.
                    if (drives != null && drives.Count > 0 && !drives.Exists(x => string.Equals(x, letter, StringComparison.OrdinalIgnoreCase))) continue;
                    int root = ix.Add(letter, -1, true);
                    bool done = false;
                    if (elevated && di.DriveFormat == "NTFS") {
                        // The count and blob length are recorded so a failed scan can be undone
                        // with Truncate before Walk re-adds this drive.
                        int c0 = ix.Count, b0 = ix.BlobLen;
                        try { ScanMft(ix, root, letter, progress); done = true; ix.FromMft = true; }
                        catch { ix.Truncate(c0, b0); }
                    }
                    if (!done) Walk(ix, root, letter, progress);
                } catch { }
            }
            ix.Off[ix.Count] = ix.BlobLen;
            ix.Built = DateTime.Now;
            return ix;
        }

        /// <summary>
        /// Reads all USN records in 1 MiB batches and adds each name under the drive root first. A
        /// second pass fixes parents because a record's parent may appear later in the enumeration.
        /// frn2ix maps a reference to its index plus one, with zero meaning unseen. par holds each
        /// new entry's raw parent reference, indexed relative to baseIdx.
        /// </summary>
        static unsafe void ScanMft(Index ix, int root, string letter, Action<int> progress) {
            using (var h = Native.CreateFile(@"\\.\" + letter, Native.GENERIC_READ, Native.FILE_SHARE_READ | Native.FILE_SHARE_WRITE,
                       IntPtr.Zero, Native.OPEN_EXISTING, 0, IntPtr.Zero)) {
                // Failing to open the volume throws, which sends Build to its rollback and Walk
                // fallback.
                if (h.IsInvalid) throw new System.ComponentModel.Win32Exception(Marshal.GetLastWin32Error());
                int baseIdx = ix.Count;
                var frn2ix = new int[1 << 20];
                var par = new int[1 << 20];
                byte[] buf = new byte[1 << 20];
                var nameBuf = new byte[2048];
                var med = new Native.MFT_ENUM_DATA_V0 { StartFileReferenceNumber = 0, LowUsn = 0, HighUsn = long.MaxValue };
                fixed (byte* pb = buf, pn = nameBuf) {
                    while (true) {
                        uint ret;
                        // Each reply holds an 8-byte next-start reference followed by packed
                        // records. Error 38 ends the loop; any other error propagates to Build.
                        if (!Native.DeviceIoControl(h, Native.FSCTL_ENUM_USN_DATA, ref med, Marshal.SizeOf(med), pb, buf.Length, out ret, IntPtr.Zero)) {
                            int e = Marshal.GetLastWin32Error();
                            if (e == 38) break; // end of file
                            throw new System.ComponentModel.Win32Exception(e);
                        }
                        // A reply of 8 bytes or fewer carries no records.
                        if (ret <= 8) break;
                        med.StartFileReferenceNumber = *(ulong*)pb;
                        uint off = 8;
                        // Needs 60 bytes left, enough to read the fixed fields through the name
                        // offset at +58.
                        while (off + 60 <= ret) {
                            byte* p = pb + off;
                            uint recLen = *(uint*)p;
                            if (recLen == 0) break;
                            ushort ver = *(ushort*)(p + 4);
                            // Only version 2 records are parsed; other versions are stepped over
                            // by their length.
                            if (ver == 2) {
                                // Only the low 48 bits of the reference are kept, so the values
                                // work as array indexes.
                                long frn = *(long*)(p + 8) & 0xFFFFFFFFFFFFL;
                                long prn = *(long*)(p + 16) & 0xFFFFFFFFFFFFL;
                                uint attr = *(uint*)(p + 52);
                                int nlen = *(ushort*)(p + 56);
                                int noff = *(ushort*)(p + 58);
                                // Records with reference 5, references at or above the cap, and
                                // empty names are not added.
                                if (frn == 5 || frn >= 0x7FFFFFF0 || prn >= 0x7FFFFFF0 || nlen <= 0) { /* skip hostile refs */ }
                                else {
                                    // Record names are UTF-16 with nlen in bytes, so nlen / 2
                                    // chars are encoded to UTF-8 into the 2048-byte nameBuf.
                                    int n = Encoding.UTF8.GetBytes((char*)(p + noff), nlen / 2, pn, nameBuf.Length);
                                    // The parent starts as the drive root and is corrected in the
                                    // second pass.
                                    var i = ix.Add(pn, n, root, (attr & Native.FILE_ATTRIBUTE_DIRECTORY) != 0);
                                    // Grows to at least frn + 1, doubling when larger, below the
                                    // cap; for example, frn 3,000,000 on a length of 1,048,576
                                    // gives 3,000,001.
                                    if (frn >= frn2ix.Length) Array.Resize(ref frn2ix, (int)Math.Min(0x7FFFFFF0L, Math.Max(frn + 1, frn2ix.Length * 2L)));
                                    frn2ix[frn] = i + 1;
                                    int k = i - baseIdx;
                                    if (k >= par.Length) Array.Resize(ref par, par.Length * 2);
                                    par[k] = (int)prn;
                                }
                            }
                            off += recLen;
                        }
                        if (progress != null) progress(ix.Count);
                    }
                    // Parents equal to 5, beyond the map, or never seen resolve to the drive root;
                    // all others become the mapped index.
                    for (int k = baseIdx; k < ix.Count; k++) {
                        int p = par[k - baseIdx];
                        ix.Parent[k] = (p == 5 || p >= frn2ix.Length || frn2ix[p] == 0) ? root : frn2ix[p] - 1;
                    }
                }
            }
        }

        /// <summary>
        /// A shared queue holds (index, path) pairs. pending counts directories queued but not yet
        /// finished, so the worker that brings it to zero completes the queue and releases every
        /// thread from GetConsumingEnumerable.
        /// </summary>
        static void Walk(Index ix, int rootIdx, string rootPath, Action<int> progress) {
            var q = new BlockingCollection<KeyValuePair<int, string>>();
            // Starts at 1 for the root item queued next.
            int pending = 1;
            q.Add(new KeyValuePair<int, string>(rootIdx, rootPath));
            // Uses between 2 and 8 workers.
            int n = Math.Max(2, Math.Min(8, Environment.ProcessorCount));
            var threads = new Thread[n];
            for (int t = 0; t < n; t++) {
                threads[t] = new Thread(() => {
                    var names = new List<string>();
                    var attrs = new List<uint>();
                    foreach (var item in q.GetConsumingEnumerable()) {
                        // The finally still runs when listing throws, so each dequeued item
                        // decrements pending exactly once.
                        try {
                            names.Clear(); attrs.Clear();
                            // The \\?\ prefix lifts the classic path-length limit, and basic info
                            // skips short-name lookup.
                            IntPtr h = Native.FindFirstFileExW(@"\\?\" + item.Value + @"\*", Native.FindExInfoBasic, out var f, Native.FindExSearchNameMatch, IntPtr.Zero, Native.FIND_FIRST_EX_LARGE_FETCH);
                            if (h != new IntPtr(-1)) {
                                do {
                                    string nm = f.cFileName;
                                    if (nm == "." || nm == "..") continue;
                                    names.Add(nm); attrs.Add(f.dwFileAttributes);
                                } while (Native.FindNextFileW(h, out f));
                                Native.FindClose(h);
                            }
                            if (names.Count > 0) {
                                // Names are gathered outside the lock and added in one batch,
                                // because Add mutates shared arrays; the index itself is the lock
                                // object.
                                lock (ix) {
                                    for (int i = 0; i < names.Count; i++) {
                                        bool dir = (attrs[i] & Native.FILE_ATTRIBUTE_DIRECTORY) != 0;
                                        int idx = ix.Add(names[i], item.Key, dir);
                                        // pending rises before the child is queued so it cannot
                                        // reach zero while work remains. Directories with
                                        // attribute bit 0x400 are recorded but not entered.
                                        if (dir && (attrs[i] & 0x400) == 0) { Interlocked.Increment(ref pending); q.Add(new KeyValuePair<int, string>(idx, item.Value + "\\" + names[i])); }
                                    }
                                }
                                if (progress != null) progress(ix.Count);
                            }
                        } catch { }
                        finally { if (Interlocked.Decrement(ref pending) == 0) q.CompleteAdding(); }
                    }
                });
                // Background threads at below-normal priority do not keep the process alive or
                // compete with the foreground.
                threads[t].IsBackground = true;
                threads[t].Priority = ThreadPriority.BelowNormal;
                threads[t].Start();
            }
            foreach (var th in threads) th.Join();
        }
    }
}
