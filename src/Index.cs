/*
 * Stores names in one UTF-8 blob with parallel arrays: Off gives each entry's start, Parent its
 * containing entry (-1 for roots), and Flags marks directories. Add keeps Off[Count] equal to
 * BlobLen, so entry i spans Off[i] to Off[i+1]-1 followed by a zero byte. Match helpers compare
 * against targets pre-folded by FoldBytes. Save writes a header and the arrays to a temporary file
 * and then renames it; Load reads that layout back and returns null on any failure.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace FastFind {
    sealed class Index {
        /// <summary>
        /// Save writes this tag first, and Load rejects files whose first int differs.
        /// </summary>
        const int Magic = 'F' | ('F' << 8) | ('X' << 16) | ('3' << 24);
        public byte[] Blob = new byte[4 << 20];
        public int[] Off = new int[1 << 16];
        public int[] Parent = new int[1 << 16];
        public byte[] Flags = new byte[1 << 16]; // bit0 = directory
        public int Count, BlobLen;
        public DateTime Built = DateTime.Now;
        public bool FromMft;

        public static readonly byte[] Fold = MakeFold();
        /// <summary>
        /// Only A-Z fold to a-z, and UTF-8 multibyte sequences pass through unchanged, so non-ASCII
        /// letters match case-sensitively.
        /// </summary>
        static byte[] MakeFold() { var f = new byte[256]; for (int i = 0; i < 256; i++) f[i] = i >= 'A' && i <= 'Z' ? (byte)(i + 32) : (byte)i; return f; }

        public static byte[] FoldBytes(string s) {
            byte[] b = Encoding.UTF8.GetBytes(s);
            for (int i = 0; i < b.Length; i++) b[i] = Fold[b[i]];
            return b;
        }

        /// <summary>
        /// The arrays grow when Count + 2 exceeds their capacity, because Off needs slots for both
        /// the new entry and the end sentinel.
        /// </summary>
        public unsafe int Add(byte* name, int len, int parent, bool dir) {
            if (Count + 2 > Off.Length) {
                int n = Off.Length * 2;
                Array.Resize(ref Off, n); Array.Resize(ref Parent, n); Array.Resize(ref Flags, n);
            }
            // Needs len + 1 bytes for the name and its zero byte. The blob doubles, or grows to
            // the exact need if that is larger, capped at int.MaxValue - 63.
            if ((long)BlobLen + len + 1 > Blob.Length) {
                long n = Math.Max((long)Blob.Length * 2, BlobLen + len + 1L);
                if (n > int.MaxValue - 63) n = int.MaxValue - 63;
                Array.Resize(ref Blob, (int)n);
            }
            Off[Count] = BlobLen;
            if (len > 0) System.Runtime.InteropServices.Marshal.Copy((IntPtr)name, Blob, BlobLen, len);
            BlobLen += len; Blob[BlobLen++] = 0;
            Parent[Count] = parent;
            Flags[Count] = (byte)(dir ? 1 : 0);
            Off[Count + 1] = BlobLen;
            return Count++;
        }
        public unsafe int Add(string name, int parent, bool dir) {
            byte[] b = Encoding.UTF8.GetBytes(name);
            fixed (byte* p = b) return Add(p, b.Length, parent, dir);
        }

        /// <summary>
        /// Rolls back to an earlier Count and BlobLen; stale array contents past that point are
        /// overwritten by later Adds.
        /// </summary>
        public void Truncate(int count, int blobLen) { Count = count; BlobLen = blobLen; Off[Count] = BlobLen; }

        public bool IsDir(int i) => (Flags[i] & 1) != 0;
        /// <summary>
        /// Subtracts one for the zero byte after each name.
        /// </summary>
        public int NameLen(int i) => Off[i + 1] - Off[i] - 1;
        public string GetName(int i) => Encoding.UTF8.GetString(Blob, Off[i], NameLen(i));
        /// <summary>
        /// Follows Parent links for at most 512 steps, then joins the names root-first. A bare
        /// drive gets a trailing backslash, so the C: entry gives C:\ while its child gives
        /// C:\Windows.
        /// </summary>
        public string GetPath(int i) {
            var chain = new List<int>();
            int g = 0;
            while (i >= 0 && g++ < 512) { chain.Add(i); i = Parent[i]; }
            var sb = new StringBuilder(260);
            for (int k = chain.Count - 1; k >= 0; k--) {
                if (sb.Length > 0) sb.Append('\\');
                sb.Append(GetName(chain[k]));
            }
            if (sb.Length == 2 && sb[1] == ':') sb.Append('\\');
            return sb.ToString();
        }
        public string GetDir(int i) => Parent[i] >= 0 ? GetPath(Parent[i]) : "";

        // case-insensitive (ASCII-folded) compare with a pre-folded target
        public bool NameEq(int i, byte[] t) {
            // Lengths are compared before any bytes are compared.
            int o = Off[i]; if (Off[i + 1] - o - 1 != t.Length) return false;
            var b = Blob; var f = Fold;
            for (int k = 0; k < t.Length; k++) if (f[b[o + k]] != t[k]) return false;
            return true;
        }
        // name == stem + "." + single word, i.e. name equals t plus exactly one more component with no further dot
        public bool StemEq(int i, byte[] t) {
            int o = Off[i], L = Off[i + 1] - o - 1;
            // Requires at least one character after the dot; target readme (6 bytes) matches
            // readme.txt but not readme. (7 bytes) or readme.tar.gz.
            if (L <= t.Length + 1) return false;
            var b = Blob; var f = Fold;
            if (b[o + t.Length] != '.') return false;
            for (int k = 0; k < t.Length; k++) if (f[b[o + k]] != t[k]) return false;
            for (int k = o + t.Length + 1; k < o + L; k++) if (b[k] == '.') return false;
            return true;
        }
        public bool StartsWith(int i, byte[] t) {
            int o = Off[i]; if (Off[i + 1] - o - 1 < t.Length) return false;
            var b = Blob; var f = Fold;
            for (int k = 0; k < t.Length; k++) if (f[b[o + k]] != t[k]) return false;
            return true;
        }
        public bool Contains(int i, byte[] t) {
            // end is the last start position where t still fits before the zero byte. An empty t
            // matches every name, and a name shorter than t never enters the loop.
            int o = Off[i], end = Off[i + 1] - 1 - t.Length;
            var b = Blob; var f = Fold;
            for (int j = o; j <= end; j++) {
                int k = 0;
                while (k < t.Length && f[b[j + k]] == t[k]) k++;
                if (k == t.Length) return true;
            }
            return false;
        }

        public void Save(string file) {
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            string tmp = file + ".tmp";
            using (var fs = new FileStream(tmp, FileMode.Create, FileAccess.Write, FileShare.None, 1 << 20)) {
                var bw = new BinaryWriter(fs);
                // Header layout is magic, Count, BlobLen, ticks, and FromMft. Flush pushes it into
                // fs before the raw writes below go straight to the stream.
                bw.Write(Magic); bw.Write(Count); bw.Write(BlobLen); bw.Write(Built.Ticks); bw.Write(FromMft);
                bw.Flush();
                fs.Write(Blob, 0, BlobLen);
                // Count + 1 offsets are written, which includes the end sentinel.
                WriteInts(fs, Off, Count + 1); WriteInts(fs, Parent, Count); fs.Write(Flags, 0, Count);
            }
            // The finished temp file replaces any existing index.
            if (File.Exists(file)) File.Delete(file);
            File.Move(tmp, file);
        }
        static void WriteInts(Stream s, int[] a, int n) {
            byte[] buf = new byte[n * 4];
            Buffer.BlockCopy(a, 0, buf, 0, buf.Length);
            s.Write(buf, 0, buf.Length);
        }
        static void ReadFull(Stream s, byte[] b, int n) {
            int o = 0;
            // Read may return fewer bytes than asked, so the loop repeats; a zero-byte read
            // throws, which Load turns into null.
            while (o < n) { int r = s.Read(b, o, n - o); if (r <= 0) throw new EndOfStreamException(); o += r; }
        }
        static int[] ReadInts(Stream s, int n, int alloc) {
            byte[] buf = new byte[n * 4]; ReadFull(s, buf, buf.Length);
            // Slots beyond n stay zero, and Count + 2 slots let Add write its sentinel before it
            // needs to grow.
            var a = new int[alloc]; Buffer.BlockCopy(buf, 0, a, 0, buf.Length);
            return a;
        }
        public static Index Load(string file) {
            // A missing file, wrong tag, short read or any other exception yields null rather than
            // an exception.
            try {
                if (!File.Exists(file)) return null;
                using (var fs = new FileStream(file, FileMode.Open, FileAccess.Read, FileShare.Read, 1 << 20)) {
                    var br = new BinaryReader(fs);
                    if (br.ReadInt32() != Magic) return null;
                    var ix = new Index();
                    ix.Count = br.ReadInt32(); ix.BlobLen = br.ReadInt32(); ix.Built = new DateTime(br.ReadInt64());
                    ix.FromMft = br.ReadBoolean();
                    ix.Blob = new byte[ix.BlobLen + 1];
                    ReadFull(fs, ix.Blob, ix.BlobLen);
                    ix.Off = ReadInts(fs, ix.Count + 1, ix.Count + 2);
                    ix.Parent = ReadInts(fs, ix.Count, ix.Count + 2);
                    ix.Flags = new byte[ix.Count + 2];
                    ReadFull(fs, ix.Flags, ix.Count);
                    return ix;
                }
            } catch { return null; }
        }
    }
}
