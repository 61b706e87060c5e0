using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace FastFind;

public static class Catalog
{
    static Volume[] vols = [];
    static int pending;
    static bool started;
    public static event Action? Changed;
    public static readonly List<string> Errors = new();
    public static bool Busy => pending > 0;
    public static long Total => vols.Sum(v => (long)v.Count);

    public static void Start()
    {
        if (started) return;
        started = true;
        var drives = DriveInfo.GetDrives()
            .Where(d => d.DriveType is DriveType.Fixed or DriveType.Removable && d.IsReady && d.DriveFormat == "NTFS").ToList();
        // Pending is set before any task starts so Busy is true from the first call.
        pending = drives.Count;
        foreach (var d in drives)
        _ = Task.Run(() =>
        {
            try
            {
                var v = new Volume(d.Name[0]);
                v.Load();
                // The volume array is replaced, never mutated, so Search can read a snapshot
                // without locking.
                lock (Errors) vols = [.. vols, v];
            }
            catch (Exception e) { lock (Errors) Errors.Add($"{d.Name} {e.Message}"); }
            Interlocked.Decrement(ref pending);
            // Raised once per drive, successful or not, on a worker thread; handlers must marshal
            // to the UI themselves.
            Changed?.Invoke();
        });
    }

    /// <summary>Parses once, then scans every volume. Each volume only takes its read lock,
    /// so several callers can search at the same time while the watchers keep the index
    /// live underneath them.</summary>
    public static ResultList Search(string q, SearchOptions o, CancellationToken ct)
    {
        var query = Query.Parse(q, o);
        // Taken once so volumes finishing their load mid-search don't shift the hit arrays.
        var vs = vols;
        var hits = new int[vs.Length][];
        for (int i = 0; i < vs.Length; i++) hits[i] = vs[i].Find(query, ct);
        return new ResultList(vs, hits);
    }
}

public sealed class ResultList : System.Collections.IList
{
    private readonly Volume[] vs;
    private readonly int[][] hits;
    private readonly int[] start;
    private int[]? perm;
    const int SortCap = 300_000;

    public ResultList(Volume[] vs, int[][] hits)
    {
        this.vs = vs; this.hits = hits;
        start = new int[vs.Length + 1];
        // Example: hit counts 3, 0, 5 give start {0, 3, 3, 8}, so global index 4 is the second hit
        // of the third volume.
        for (int i = 0; i < vs.Length; i++) start[i + 1] = start[i] + hits[i].Length;
    }

    public int Count => start[^1];

    /// <summary>Sorts the full hit set by one column across all volumes. Name and Dir sort by
    /// text; any other column reads file metadata, sorting by size for "Size" and by
    /// last-write time otherwise.</summary>
    public ResultList? Sorted(string col, bool desc, CancellationToken ct)
    {
        int total = Count;
        // Null tells the caller the set was too large to sort.
        if (total > SortCap) return null;        // metadata reads for 300k paths would dominate
        var order = new int[total];
        for (int i = 0; i < total; i++) order[i] = i;
        var opts = new ParallelOptions { CancellationToken = ct };
        if (col is "Name" or "Dir")
        {
            var keys = new string[total];
            Parallel.For(0, total, opts, i =>
            {
                var d = Describe(i);
                // Dir sorts by full path so same-folder names stay grouped and ordered.
                keys[i] = col == "Name" ? d.Name : d.Dir.EndsWith('\\') ? d.Dir + d.Name : d.Dir + "\\" + d.Name;
            });
            Array.Sort(keys, order, StringComparer.OrdinalIgnoreCase);
        }
        else
        {
            var keys = new long[total];
            Parallel.For(0, total, opts, i =>
            {
                var r = new Row(this, i);
                r.Stat();
                // Missing files keep Bytes -1 and default time, so they sort first ascending.
                keys[i] = col == "Size" ? r.Bytes : r.Time.Ticks;
            });
            Array.Sort(keys, order);
        }
        if (desc) Array.Reverse(order);
        // Sorting an already sorted list composes permutations so indices still reach the original
        // hits.
        return new ResultList(vs, hits) { perm = perm is null ? order : order.Select(j => perm[j]).ToArray() };
    }

    public (string Name, string Dir, bool IsDir) Describe(int index)
    {
        if (perm is not null) index = perm[index];
        int v = 0;
        while (index >= start[v + 1]) v++;
        return vs[v].Describe(hits[v][index - start[v]]);
    }

    public object this[int index] { get => new Row(this, index); set => throw new NotSupportedException(); }
    public int IndexOf(object? value) => value is Row r && ReferenceEquals(r.Src, this) ? r.Index : -1;
    public bool Contains(object? value) => IndexOf(value) >= 0;
    public System.Collections.IEnumerator GetEnumerator()
    {
        // Count is read each step but the list never changes after construction.
        for (int i = 0; i < Count; i++) yield return this[i];
    }
    public void CopyTo(Array array, int index)
    {
        for (int i = 0; i < Count; i++) array.SetValue(this[i], index + i);
    }
    public bool IsReadOnly => true;
    public bool IsFixedSize => true;
    public bool IsSynchronized => false;
    public object SyncRoot => this;
    public int Add(object? value) => throw new NotSupportedException();
    public void Clear() => throw new NotSupportedException();
    public void Insert(int index, object? value) => throw new NotSupportedException();
    public void Remove(object? value) => throw new NotSupportedException();
    public void RemoveAt(int index) => throw new NotSupportedException();
}

/// <summary>Row objects are created per access. Modified and Size hit the filesystem
/// lazily, once, from the binding — name sorting stays free.</summary>
public sealed class Row
{
    public readonly ResultList Src;
    public readonly int Index;
    public string Name { get; }
    public string Dir { get; }
    public bool IsDir { get; }
    /// <summary>
    /// Drive roots already end in a backslash, so none is added twice.
    /// </summary>
    public string Full => Dir.EndsWith('\\') ? Dir + Name : Dir + "\\" + Name;

    string size = "", mod = "";
    public long Bytes = -1;
    private bool stat;
    public DateTime Time;

    public Row(ResultList src, int index)
    {
        Src = src; Index = index;
        (Name, Dir, IsDir) = src.Describe(index);
    }

    /// <summary>One filesystem round trip answers size, time and exists together.
    /// Called from the Size and Modified bindings and during a metadata sort.</summary>
    internal void Stat()
    {
        // The flag is set before the try so a failing path is not retried on every binding read.
        if (stat) return;
        stat = true;
        try
        {
            FileSystemInfo f = IsDir ? new DirectoryInfo(Full) : new FileInfo(Full);
            if (!f.Exists) return;
            Time = f.LastWriteTime;
            mod = Time.ToString("yyyy-MM-dd HH:mm");
            // Sizes round up to whole KB, so a 1-byte file shows 1 KB.
            if (f is FileInfo fi) { Bytes = fi.Length; size = ((fi.Length + 1023) / 1024).ToString("N0") + " KB"; }
        }
        catch { }
    }

    public string Size { get { Stat(); return size; } }
    public string Modified { get { Stat(); return mod; } }

    // Rows are created anew on every access, so equality is by owning list and index.
    public override bool Equals(object? o) => o is Row r && ReferenceEquals(r.Src, Src) && r.Index == Index;
    /// <summary>
    /// Consistent with Equals, since equal rows share Index.
    /// </summary>
    public override int GetHashCode() => Index;
}
