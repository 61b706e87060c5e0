/*
 * Keeps an in-memory index of one NTFS volume's file records, built by enumerating the USN data
 * once and then kept current by a background thread that reads the change journal. Names live in
 * two parallel character pools, one lowercased for scanning and one in original case for display.
 * Each entry points at its run by offset and length, and a map from masked reference number to
 * entry index lets DirOf rebuild paths. Load must run first: it opens the handle that Watch reads,
 * fills the index, then starts Watch. Search and Find return entry indexes that Describe turns
 * into a name, directory and flag.
 */
using System.Buffers;
using System.ComponentModel;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32.SafeHandles;

namespace FastFind;

/// <summary>One NTFS volume's complete MFT index. The hot loop works entirely over pooled
/// char arrays: one long pool of name bytes for cache-linear scanning, and a parallel
/// original-case pool for materialising results. No per-name allocation.</summary>
public sealed class Volume
{
    const uint Dead = 1u << 31;                    // killed by a journal delete (stays for scanning, hidden everywhere else)
    const uint DirAttr = 0x10;
    /// <summary>
    /// Keeps the low 48 bits of a reference, so map keys ignore the upper 16 bits and two
    /// references differing only there land on the same entry.
    /// </summary>
    const ulong Mask = (1UL << 48) - 1;

    public readonly string Root;
    /// <summary>
    /// Both pools start at 4,194,304 chars and always grow together, so an offset valid in one is
    /// valid in the other; every name is followed by a '\0' in each.
    /// </summary>
    private char[] lower = new char[1 << 22], orig = new char[1 << 22];
    /// <summary>
    /// Entries are only appended and dead ones are flagged, never removed, so an index handed out
    /// by a search keeps naming the same slot.
    /// </summary>
    private Entry[] ents = new Entry[1 << 18];
    private readonly Dictionary<ulong, int> map = new();  // FRN mask → entry index
    private readonly ReaderWriterLockSlim rw = new();     // searches share, only Add/Remove/Compact exclusive
    /// <summary>
    /// deadChars counts name chars of flagged entries, excluding terminators; Compact resets it.
    /// </summary>
    private int pool, count, deadChars;
    private SafeFileHandle? h;

    public Volume(char letter) => Root = letter + ":\\";
    public int Count => count;

    public void Add(ulong frn, ulong parent, uint attr, ReadOnlySpan<char> name)
    {
        // A known key with the same parent and exact-case name only updates the attributes; a
        // rename or move flags the old entry dead and appends a fresh one, leaving map pointing at
        // the newest slot.
        ulong key = frn & Mask;
        if (map.TryGetValue(key, out int found))
        {
            ref Entry e = ref ents[found];
            if (e.Parent == parent && orig.AsSpan(e.Off, e.Len).SequenceEqual(name)) { e.Attr = attr; return; }
            e.Attr |= Dead; deadChars += e.Len;
        }
        // end reserves one slot for the terminator. Compaction is tried only when the pool is full
        // and more than a quarter of it is dead, e.g. pool 4,000,000 needs deadChars over
        // 1,000,000; otherwise the pools double, or grow to exactly end.
        int end = pool + name.Length + 1;
        if (end > lower.Length && deadChars > pool / 4) { Compact(); end = pool + name.Length + 1; }
        if (end > lower.Length)
        {
            int n = Math.Max(lower.Length * 2, end);
            Array.Resize(ref lower, n); Array.Resize(ref orig, n);
        }
        if (count == ents.Length)
        {
            Array.Resize(ref ents, count * 2);
        }
        name.CopyTo(orig.AsSpan(pool));
        // The lowercase copy has the same length as name, so offsets match across the pools.
        name.ToLowerInvariant(lower.AsSpan(pool));
        orig[pool + name.Length] = lower[pool + name.Length] = '\0';       // free terminator on both
        ents[count] = new Entry { Frn = frn, Parent = parent, Off = pool, Len = name.Length, Attr = attr };
        map[key] = count++;
        pool = end;
    }

    public void Remove(ulong frn)
    {
        // Unknown keys are ignored. The entry keeps its chars until Compact, but without a map key
        // it can no longer act as a parent in DirOf.
        if (!map.Remove(frn & Mask, out int i)) return;
        ents[i].Attr |= Dead;
        deadChars += ents[i].Len;
    }

    private void Compact()
    {
        // Slides live names down in index order, so offsets stay non-decreasing along ents, which
        // the binary search in Search relies on. Dead entries keep their slot with length 0 at the
        // current write point, so no index shifts.
        int w = 0;
        for (int i = 0; i < count; i++)
        {
            ref Entry e = ref ents[i];
            if ((e.Attr & Dead) != 0) { e.Off = w; e.Len = 0; continue; }
            Array.Copy(lower, e.Off, lower, w, e.Len + 1);
            Array.Copy(orig, e.Off, orig, w, e.Len + 1);
            e.Off = w; w += e.Len + 1;
        }
        pool = w; deadChars = 0;
    }

    /// <summary>Walks one USN read buffer, skipping the NTFS system metafiles. Journal deletes
    /// remove entries; creations, new names and enumerated records are added.</summary>
    private unsafe void Apply(byte* p, byte* end, bool journal)
    {
        // 60 bytes covers every field read below; a zero or negative length ends the walk instead
        // of looping forever.
        while (p + 60 <= end)
        {
            int len = *(int*)p;
            if (len <= 0) break;
            // Only records with 2 in the field at offset 4 are parsed; others are stepped over by
            // their length.
            if (*(ushort*)(p + 4) == 2)
            {
                ulong frn = (ulong)*(long*)(p + 8);
                if ((frn & Mask) >= 24)
                {
                    uint reason = *(uint*)(p + 40);
                    // In journal mode a delete wins over any other reason bits in the same record;
                    // other journal records are added only when a bit in 0x2100 is set, while
                    // enumeration adds every record.
                    if (journal && (reason & 0x200) != 0) Remove(frn);      // REASON_FILE_DELETE
                    else if (!journal || (reason & 0x2100) != 0)
                        Add(frn, (ulong)*(long*)(p + 16), *(uint*)(p + 52),
                            new ReadOnlySpan<char>(p + *(ushort*)(p + 58), *(ushort*)(p + 56) / 2));
                }
            }
            p += len;
        }
    }

    public unsafe void Load()
    {
        // The handle is kept in h because Watch reuses it after Load returns.
        h = CreateFile(@"\\.\" + Root[0] + ':', 0x8000_0000, 3, 0, 3, 0, 0);   // GENERIC_READ, r/w share, OPEN_EXISTING
        if (h.IsInvalid) throw new Win32Exception();
        byte* ctl = stackalloc byte[64];
        if (!DeviceIoControl(h, 590068 /*FSCTL_QUERY_USN_JOURNAL*/, null, 0, ctl, 64, out _, 0)) throw new Win32Exception();
        ulong id = (ulong)*(long*)ctl;
        // This USN is captured before enumeration, so changes made while enumerating are replayed
        // by Watch instead of being lost.
        long next = *(long*)(ctl + 16);
        var buf = (byte*)NativeMemory.Alloc(1 << 20);
        int ret;
        try
        {
            byte* enm = stackalloc byte[24];   // {StartFileReferenceNumber, LowUsn, HighUsn}
            *(long*)enm = 0;
            *(long*)(enm + 8) = 0;
            *(long*)(enm + 16) = next;
            // Enumeration runs without the write lock: Catalog publishes the volume only after
            // Load returns, and Watch has not started yet.
            while (DeviceIoControl(h, 590003 /*FSCTL_ENUM_USN_DATA*/, enm, 24, buf, 1 << 20, out ret, 0))
            {
                *(long*)enm = *(long*)buf;                                      // next cursor is the first 8 bytes
                Apply(buf + 8, buf + ret, false);
            }
            // The loop ends only when DeviceIoControl fails; any error other than end-of-data
            // throws, and the finally frees the buffer either way.
            if (Marshal.GetLastWin32Error() != 38) throw new Win32Exception();  // 38 = ERROR_HANDLE_EOF, normal end
        }
        finally { NativeMemory.Free(buf); }
        // A background thread, so the journal reader never keeps the process alive.
        var t = new Thread(() => Watch(id, next)) { IsBackground = true };
        t.Start();
    }

    private unsafe void Watch(ulong id, long next)
    {
        // Each read resumes from the USN returned in the previous buffer's first 8 bytes. A whole
        // batch is applied under the write lock, so a reader sees it entirely or not at all. A
        // failed read frees the buffer and ends the thread, after which the index stops following
        // changes.
        var buf = (byte*)NativeMemory.Alloc(1 << 18);
        byte* rd = stackalloc byte[40];
        // {StartUsn, Reason mask, ReturnOnlyOnClose, timeout, bytes to wait for, id}
        while (true)
        {
            *(long*)rd = next; *(int*)(rd + 8) = 0x3300; *(int*)(rd + 12) = 0; *(long*)(rd + 16) = 0; *(long*)(rd + 24) = 1; *(long*)(rd + 32) = (long)id;
            if (!DeviceIoControl(h!, 590011 /*FSCTL_READ_USN_JOURNAL*/, rd, 40, buf, 1 << 18, out int ret, 0)) { NativeMemory.Free(buf); return; }
            next = *(long*)buf;
            rw.EnterWriteLock(); try { Apply(buf + 8, buf + ret, true); } finally { rw.ExitWriteLock(); }
        }
    }

    /// <summary>Substring search. Positions are scanned cache-linearly across parallel chunks
    /// over the longest term, which keeps the match rate tiny; full terms are verified and
    /// the owning entry resolved by binary search. No entry objects are created.</summary>
    public int[] Search(string[] terms, CancellationToken ct)
    {
        rw.EnterReadLock();
        try
        {
        // Arrays and counts are copied once; the read lock keeps Add and Compact from replacing
        // them mid-scan.
        var ents = this.ents; var lower = this.lower; int count = this.count, n = pool;
        // With no terms, every live entry is returned in index order.
        if (terms.Length == 0)
        {
            var all = new List<int>(count);
            for (int i = 0; i < count; i++) if ((ents[i].Attr & Dead) == 0) all.Add(i);
            return all.ToArray();
        }
        // Scanning for the longest term keeps raw hits rarest; the other terms are checked only on
        // those hits.
        string primary = terms.MaxBy(t => t.Length)!;
        // Pools under 262,144 chars are scanned as one chunk, larger ones as four chunks per
        // processor. Bounds use long math to avoid overflow: n=1000, parts=4, p=1 gives 250 to
        // 500.
        int parts = n < 1 << 18 ? 1 : Environment.ProcessorCount * 4;
        var res = new List<int>[parts];
        Parallel.For(0, parts, new ParallelOptions { CancellationToken = ct }, p =>
        {
            int from = (int)((long)n * p / parts), upto = (int)((long)n * (p + 1) / parts);
            // The window runs primary.Length - 1 chars past the chunk end so a match straddling
            // the boundary is still found, while the check below drops matches that start past it.
            var window = lower.AsSpan(from, Math.Min(n, upto + primary.Length - 1) - from);
            var list = new List<int>();
            for (int rel = 0; rel < upto - from;)
            {
                int at = window[rel..].IndexOf(primary.AsSpan());
                if (at < 0 || from + rel + at >= upto) break;
                int pos = from + rel + at;
                // Finds the last entry whose offset is at or before pos, the name holding the
                // match; this needs offsets non-decreasing by index.
                int lo = 0, hi = count - 1;
                while (lo < hi) { int mid = (lo + hi + 1) >> 1; if (ents[mid].Off <= pos) lo = mid; else hi = mid - 1; }
                ref Entry e = ref ents[lo];
                if ((e.Attr & Dead) == 0)
                {
                    var s = lower.AsSpan(e.Off, e.Len);
                    // The match belongs to exactly one entry: the one whose stored run
                    // starts here. That makes every name counted once regardless of chunking.
                    bool owns = e.Off + s.IndexOf(primary.AsSpan()) == pos;
                    bool ok = owns;
                    foreach (var t in terms) if (s.IndexOf(t.AsSpan()) < 0) { ok = false; break; }
                    if (ok) list.Add(lo);
                }
                // Resumes just past the terminator, so a name holding the term several times is
                // tested once.
                rel = e.Off + e.Len + 1 - from;     // skip this name; don't re-report within it
            }
            res[p] = list;
        });
        // Chunk lists are concatenated in chunk order.
        return res.SelectMany(l => l).ToArray();
        }
        finally { rw.ExitReadLock(); }
    }

    public (string Name, string Dir, bool IsDir) Describe(int i)
    {
        rw.EnterReadLock();
        // The strings are built under the read lock so a concurrent Compact cannot move the chars
        // being copied.
        try { var e = ents[i]; return (new string(orig, e.Off, e.Len), DirOf(e), (e.Attr & DirAttr) != 0); }
        finally { rw.ExitReadLock(); }
    }

    private string DirOf(Entry e)
    {
        var parts = new List<string>();
        ulong parent = e.Parent;
        // Walks parents through map until one is missing, up to 256 levels. Example: parent docs,
        // whose parent Users has an unmapped parent, gives parts docs, Users, reversed to
        // C:\Users\docs; a top-level item yields Root alone.
        while (parts.Count < 256 && map.TryGetValue(parent & Mask, out int i))
        {
            ref Entry c = ref ents[i];
            parts.Add(new string(orig, c.Off, c.Len));
            parent = c.Parent;
        }
        parts.Reverse();
        return Root + string.Join('\\', parts);
    }

    public int[] Find(Query q, CancellationToken ct)
    {
        // Fast queries go to the pooled substring scan; all others test each live entry.
        if (q.Fast) return Search(q.FastTerms, ct);
        rw.EnterReadLock();
        try
        {
        var ents = this.ents; int count = this.count;
        // Below 16,384 entries one chunk is used, otherwise four per processor; each chunk fills
        // its own list, so no locking is needed.
        int parts = count < 1 << 14 ? 1 : Environment.ProcessorCount * 4;
        var res = new List<int>[parts];
        Parallel.For(0, parts, new ParallelOptions { CancellationToken = ct }, p =>
        {
            res[p] = [];
            int from = (int)((long)count * p / parts), upto = (int)((long)count * (p + 1) / parts);
            for (int i = from; i < upto; i++)
                if ((ents[i].Attr & Dead) == 0 && Matches(q, i)) res[p].Add(i);
        });
        return res.SelectMany(l => l).ToArray();
        }
        finally { rw.ExitReadLock(); }
    }

    private bool Matches(Query q, int i)
    {
        // Alts is read as an OR of AND groups: the first group whose terms all pass matches, and
        // no groups at all matches everything.
        if (q.Alts.Length == 0) return true;
        string? full = null;                // path assembled at most once per entry
        foreach (var alt in q.Alts)
        {
            bool hit = true;
            foreach (var t in alt) if (!Test(t, i, ref full)) { hit = false; break; }
            if (hit) return true;
        }
        return false;
    }

    private bool Test(Query.Term t, int i, ref string? full)
    {
        var e = ents[i];
        bool dir = (e.Attr & DirAttr) != 0;
        var span = orig.AsSpan(e.Off, e.Len);
        bool hit;
        // Extension terms match only files, looking up the text after the last dot without
        // allocating; a name with no dot never matches.
        if (t.Exts != null)
        {
            int dot = span.LastIndexOf('.');
            hit = !dir && dot >= 0 && t.Exts.GetAlternateLookup<ReadOnlySpan<char>>().Contains(span[(dot + 1)..]);
        }
        else if ((t.Dir == 1 && !dir) || (t.Dir == 2 && dir)) hit = false;
        else if (t.Re != null || t.Text.Length > 0)
        {
            // Path terms test the full path, built once per entry and shared across terms through
            // full.
            ReadOnlySpan<char> sub = span;
            if (t.Path) sub = (full ??= DirOf(e).TrimEnd('\\') + "\\" + new string(span)).AsSpan();
            hit = t.Re != null ? t.Re.IsMatch(sub) : Contains(sub, t.Text, t.Case, t.Word);
        }
        else hit = true;
        // Not inverts every outcome, including the filters where Dir 1 keeps folders and 2 keeps
        // files; a term with no text, regex, extensions or filter passes.
        return hit != t.Not;
    }

    /// <summary>Substring search with the case and whole-word rules applied per match.</summary>
    static bool Contains(ReadOnlySpan<char> hay, string needle, bool cs, bool word)
    {
        var cmp = cs ? StringComparison.Ordinal : StringComparison.OrdinalIgnoreCase;
        // A rejected whole-word hit retries one char later. Example: cat in concat cat first
        // matches at 3 after n and is rejected; the retry finds 7, bounded by a space and the end,
        // so true.
        for (int at = 0; at <= hay.Length;)
        {
            int found = hay[at..].IndexOf(needle, cmp);
            if (found < 0) return false;
            int s = at + found, e = s + needle.Length;
            if (!word || ((s == 0 || !char.IsLetterOrDigit(hay[s - 1])) && (e == hay.Length || !char.IsLetterOrDigit(hay[e]))))
                return true;
            at = s + 1;
        }
        return false;
    }

    /// <summary>
    /// SetLastError lets Load read the end-of-data code through Marshal.GetLastWin32Error.
    /// </summary>
    [DllImport("kernel32", CharSet = CharSet.Unicode, SetLastError = true)]
    static extern SafeFileHandle CreateFile(string name, uint access, uint share, nint sec, uint disp, uint flags, nint tmpl);
    [DllImport("kernel32", SetLastError = true)]
    static unsafe extern bool DeviceIoControl(SafeFileHandle h, uint code, void* inBuf, int inSize, void* outBuf, int outSize, out int ret, nint ovl);
}

/// <summary>
/// Off and Len locate the name in both pools; Frn and Parent are stored whole, and only map keys
/// are masked.
/// </summary>
internal struct Entry { public ulong Frn, Parent; public int Off, Len; public uint Attr; }
