using Xunit;

namespace FastFind.Tests;

public class SearchTests
{
    static readonly SearchOptions Plain = new(false, false, false, false, FilterKind.All);

    /// <summary>C:\Docs\{Report.txt, report.pdf, photo.JPG}, C:\my report.doc, C:\reports\reporting.txt</summary>
    static Volume Sample()
    {
        var v = new Volume('C');
        v.Add(100, 5, 0x10, "Docs");
        v.Add(101, 100, 0x20, "Report.txt");
        v.Add(102, 100, 0x20, "report.pdf");
        v.Add(103, 5, 0x20, "my report.doc");
        v.Add(104, 100, 0x20, "photo.JPG");
        v.Add(105, 5, 0x10, "reports");
        v.Add(106, 105, 0x20, "reporting.txt");
        return v;
    }

    static string[] Find(Volume v, string q, SearchOptions? o = null) =>
        v.Find(Query.Parse(q, o ?? Plain), default).Select(i => v.Describe(i).Name).Order(StringComparer.Ordinal).ToArray();

    [Fact]
    public void Terms_and_or_not_quotes_and_wildcards()
    {
        var v = Sample();
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf", "reporting.txt", "reports"], Find(v, "report"));
        Assert.Equal(["Report.txt", "reporting.txt"], Find(v, "report txt"));
        Assert.Equal(["Docs", "my report.doc", "report.pdf"], Find(v, "pdf|doc"));
        Assert.Equal(["my report.doc", "report.pdf", "reports"], Find(v, "report !txt"));
        Assert.Equal(["!"], Find(Add(new Volume('D'), "!"), "!"));
        Assert.Equal(["my report.doc"], Find(v, "\"my report\""));
        Assert.Equal(["Report.txt", "reporting.txt"], Find(v, "*.txt"));
        Assert.Equal(["reports"], Find(v, "rep????"));
        Assert.Equal(["Report.txt", "report.pdf", "reporting.txt", "reports"], Find(v, "REP*"));
    }

    static Volume Add(Volume v, string name) { v.Add(7, 5, 0x20, name); return v; }

    [Fact]
    public void Directives_and_options()
    {
        var v = Sample();
        Assert.Equal(["photo.JPG", "report.pdf"], Find(v, "ext:pdf;.jpg"));
        Assert.Equal(["reports"], Find(v, "folder:rep"));
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf", "reporting.txt"], Find(v, "file:rep"));
        Assert.Equal(["Docs", "Report.txt", "photo.JPG", "report.pdf"], Find(v, "path:docs"));
        Assert.Equal(["Report.txt", "report.pdf"], Find(v, @"docs\rep"));
        Assert.Equal(["Report.txt"], Find(v, "case:Report"));
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf"], Find(v, "ww:report"));
        Assert.Equal(["reports"], Find(v, "regex:^rep.*s$"));
        Assert.Equal(["Report.txt"], Find(v, "Report", Plain with { MatchCase = true }));
        Assert.Equal(5, Find(v, "nocase:REPORT", Plain with { MatchCase = true }).Length);
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf"], Find(v, "report", Plain with { WholeWord = true, MatchPath = true }));
        Assert.Equal(["Report.txt", "reporting.txt"], Find(v, @"^r.*\.txt$", Plain with { UseRegex = true }));
        Assert.ThrowsAny<ArgumentException>(() => Query.Parse("regex:(", Plain));
        Assert.Equal(["unknown:x"], Find(Add(new Volume('E'), "unknown:x"), "unknown:x"));
    }

    [Fact]
    public void Filter_tabs_and_the_fast_path()
    {
        var v = Sample();
        Assert.Equal(["Docs", "reports"], Find(v, "", Plain with { Filter = FilterKind.Folder }));
        Assert.Equal(["photo.JPG"], Find(v, "", Plain with { Filter = FilterKind.Picture }));
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf", "reporting.txt"], Find(v, "rep|doc", Plain with { Filter = FilterKind.Document }));
        Assert.Equal(["Report.txt", "my report.doc", "report.pdf", "reporting.txt"], Find(v, "report", Plain with { Filter = FilterKind.File }));

        var fast = Query.Parse("Rep TXT", Plain);
        Assert.True(fast.Fast);
        Assert.Equal(["rep", "txt"], fast.FastTerms);
        Assert.False(Query.Parse("a|b", Plain).Fast);
        Assert.False(Query.Parse("!a", Plain).Fast);
        Assert.False(Query.Parse("a", Plain with { MatchCase = true }).Fast);
        Assert.Equal(7, Find(v, "").Length);
    }

    [Fact]
    public void Volume_add_rename_remove_and_compaction()
    {
        var v = Sample();
        v.Add(101 | (3UL << 48), 100, 0x21, "Report.txt");     // same record, same name: attributes only
        Assert.Equal(7, v.Count);
        v.Add(101, 105, 0x20, "Renamed.txt");                   // moved and renamed
        Assert.Equal(@"C:\reports", v.Describe(v.Find(Query.Parse("renamed", Plain), default).Single()).Dir);
        Assert.Empty(Find(v, "Report.txt"));
        v.Remove(102);
        Assert.DoesNotContain("report.pdf", Find(v, "report"));

        // long names fill the 4M-char pool; renaming them leaves dead runs that the next add compacts
        string big = new('x', 1_000_000);
        for (int i = 0; i < 4; i++) v.Add(200, 5, 0x20, big + i);
        v.Add(201, 5, 0x20, big + "tail");
        Assert.Equal(["photo.JPG", "reporting.txt"], Find(v, "o.|g.", null).Where(n => n.Length < 100).ToArray());
        var hits = v.Search([new string('x', 20) + "3"], default);
        Assert.Equal(big + "3", v.Describe(hits.Single()).Name);
        Assert.Equal([big + "tail"], v.Search(["xtail"], default).Select(i => v.Describe(i).Name));
        Assert.Equal(["Docs", "my report.doc", "photo.JPG", "reports", "reporting.txt", "Renamed.txt"], v.Search([], default).Select(i => v.Describe(i).Name).Where(n => n.Length < 100).ToArray());
    }

    [Fact]
    public void Result_list_sorts_by_every_column_across_volumes()
    {
        // Row reads C:\... paths, which on this machine are plain file names in the current folder.
        string dir = Directory.CreateTempSubdirectory().FullName;
        Directory.SetCurrentDirectory(dir);
        var c = new Volume('C');
        c.Add(100, 5, 0x10, "Docs");
        c.Add(101, 100, 0x20, "b.txt");
        c.Add(102, 5, 0x20, "C.txt");
        var d = new Volume('D');
        d.Add(300, 5, 0x20, "a.txt");
        var when = new DateTime(2020, 1, 1);
        foreach (var (path, size, days) in new[] { (@"C:\Docs\b.txt", 30, 2), (@"C:\C.txt", 10, 3), (@"D:\a.txt", 20, 1) })
        {
            File.WriteAllBytes(path, new byte[size]);
            File.SetLastWriteTime(path, when.AddDays(days));
        }
        var list = new ResultList([c, d], [c.Search(["."], default), d.Search(["."], default)]);
        Assert.Equal(3, list.Count);
        Assert.Equal(("a.txt", @"D:\", false), list.Describe(2));
        string[] Names(ResultList? l) => Enumerable.Range(0, l!.Count).Select(i => ((Row)l[i]).Name).ToArray();
        Assert.Equal(["a.txt", "b.txt", "C.txt"], Names(list.Sorted("Name", false, default)));
        Assert.Equal(["C.txt", "b.txt", "a.txt"], Names(list.Sorted("Dir", false, default)));
        Assert.Equal(["b.txt", "a.txt", "C.txt"], Names(list.Sorted("Size", true, default)));
        var byDate = list.Sorted("Modified", false, default)!;
        Assert.Equal(["a.txt", "b.txt", "C.txt"], Names(byDate));
        Assert.Equal(["C.txt", "b.txt", "a.txt"], Names(byDate.Sorted("Name", true, default)));
        var row = (Row)byDate[1];
        Assert.Equal((@"C:\Docs\b.txt", "1 KB", 30L), (row.Full, row.Size, row.Bytes));
        Assert.Equal(when.AddDays(2).ToString("yyyy-MM-dd HH:mm"), row.Modified);
        Assert.Equal(1, byDate.IndexOf(row));
    }
}
