/*
 * Turns a search-box string and option toggles into a Query: alternatives that are ORed, each an
 * array of Terms that are ANDed. Parse splits the text into tokens, MakeTerm turns each token into
 * a Term with its directive, wildcard and option flags, and the selected filter tab is appended as
 * an extra term. Queries made only of plain substrings are flagged Fast and carry their lowercased
 * words.
 */
using System.Text.RegularExpressions;

namespace FastFind;
public sealed record SearchOptions(bool MatchCase, bool WholeWord, bool MatchPath, bool UseRegex, FilterKind Filter);

// 공백은 AND, |는 OR이다. ext:, folder:, file:, path:, regex: 같은 지시어와 !표현식을 지원한다.
public sealed class Query
{
    public Term[][] Alts = Array.Empty<Term[]>();
    public bool Fast;
    /// <summary>
    /// Lowercased Text of each term, filled only when Fast and exactly one alternative exists.
    /// </summary>
    public string[] FastTerms = Array.Empty<string>();

    static readonly Dictionary<FilterKind, string> ExtText = new()
    {
        [FilterKind.Audio] = "aac ac3 aif aifc aiff au cda dts fla flac it m1a m2a m3u m4a mid midi mka mod mp2 mp3 mpa ogg opus ra rmi snd spc umx voc wav wma xm",
        [FilterKind.Compressed] = "7z ace arj bz2 cab gz gzip jar r00 r01 r02 r03 rar tar tgz z zip",
        [FilterKind.Document] = "c chm cpp csv cxx doc docm docx dot dotm dotx h hpp htm html hxx ini java lua mht mhtml odp ods odt " +
            "pdf pps ppsm ppsx ppt pptm pptx potm potx rtf sldm sldx thmx txt vsd wpd wps wri xls xlsb xlsm xlsx xltm xltx xml",
        [FilterKind.Executable] = "bat cmd exe msi scr",
        [FilterKind.Picture] = "ani bmp gif ico jpe jpeg jpg pcx png psd tga tif tiff webp wmf",
        [FilterKind.Video] = "3g2 3gp 3gp2 3gpp amr asf avi bdmv bik d2v divx drc dsa dsm dss dsv flc fli flic flv ifo ivf m1v m2v " +
            "m4b m4p m4v mkv mov mp2v mp4 mpe mpeg mpg mpv2 qt qtl rm rmvb rp rpm smk swf ts vob webm wmv",
    };

    public static Query Parse(string text, SearchOptions o)
    {
        var alts = new List<List<Term>>();
        if (o.UseRegex)
        {
            // Regex mode makes the whole text one term; empty text gives no alternatives.
            if (text.Length > 0) alts.Add(new() { new Term { Re = Rx(text, o.MatchCase), Path = o.MatchPath } });
        }
        else
        {
            var cur = new List<Term>();
            var sb = new System.Text.StringBuilder();
            void Flush()
            {
                // A lone ! stays literal text; only !x with something after it negates.
                if (sb.Length > 0) { var t = sb.ToString(); bool neg = t.Length > 1 && t[0] == '!'; cur.Add(MakeTerm(neg ? t[1..] : t, neg, o)); }
                sb.Clear();
            }
            bool q = false;
            // Example: foo bar|baz gives [[foo, bar], [baz]]; an empty group, as in a||b, is
            // skipped.
            foreach (var c in text)
            {
                // Quotes turn splitting off and are dropped, so "a b" becomes the single token a
                // b.
                if (c == '"') q = !q;
                else if (!q && c == ' ') Flush();
                else if (!q && c == '|') { Flush(); if (cur.Count > 0) { alts.Add(cur); cur = new(); } }
                else sb.Append(c);
            }
            Flush();
            if (cur.Count > 0) alts.Add(cur);
        }
        // 필터 탭은 쿼리와 AND로 결합된다.
        Term? f = o.Filter switch
        {
            FilterKind.All => null,
            FilterKind.Folder => new Term { Dir = 1 },
            FilterKind.File => new Term { Dir = 2 },
            _ => new Term { Exts = ExtText[o.Filter].Split(' ').ToHashSet(StringComparer.OrdinalIgnoreCase) },
        };
        if (f != null)
        {
            // With no text, the filter becomes the only term, so the tab alone still narrows
            // results.
            if (alts.Count == 0) alts.Add(new List<Term>());
            foreach (var a in alts) a.Add(f);
        }

        var q2 = new Query { Alts = alts.Select(a => a.ToArray()).ToArray() };
        // 부분 단어 하나만 찾는, 지시어·정규식·와일드카드·특성 필터가 없는 쿼리는 인덱스 문자열만 보는 빠른 경로로 처리한다.
        q2.Fast = q2.Alts.Length <= 1 && q2.Alts.All(a => a.All(t => !t.Not && t.Re == null && t.Exts == null && t.Dir == 0 &&
            !t.Path && !t.Case && !t.Word));
        // Empty text on the All tab is Fast with no alternatives and empty FastTerms.
        if (q2.Fast && q2.Alts.Length == 1) q2.FastTerms = q2.Alts[0].Select(t => t.Text.ToLowerInvariant()).ToArray();
        return q2;
    }

    static Term MakeTerm(string tok, bool neg, SearchOptions o)
    {
        var t = new Term { Not = neg, Path = o.MatchPath, Case = o.MatchCase, Word = o.WholeWord };
        var k = tok.IndexOf(':');
        // k > 0 so a leading colon is no directive; unknown keys fall through, so C:\x stays whole
        // text and becomes a path term by the backslash rule.
        if (k > 0)
        {
            string key = tok[..k].ToLowerInvariant(), val = tok[(k + 1)..];
            // Only one directive per token: its value is taken as literal text or pattern, not
            // parsed again.
            switch (key)
            {
                // Example: ext:.JPG;png gives the set {jpg, png}, and the term keeps no text.
                case "ext": t.Exts = val.ToLowerInvariant().Split(';', StringSplitOptions.RemoveEmptyEntries).Select(e => e.TrimStart('.')).ToHashSet(StringComparer.OrdinalIgnoreCase); return t;
                case "folder": t.Dir = 1; tok = val; break;
                case "file": t.Dir = 2; tok = val; break;
                case "path": t.Path = true; tok = val; break;
                case "case": t.Case = true; tok = val; break;
                case "nocase": t.Case = false; tok = val; break;
                case "ww": case "wholeword": t.Word = true; tok = val; break;
                case "regex": if (val.Length > 0) t.Re = Rx(val, t.Case); return t;
            }
        }
        if (tok.Contains('\\')) t.Path = true;   // 경로가 포함된 검색어는 경로를 대상으로 한다.
        // Wildcards become an anchored pattern that must match the whole target: *.txt gives
        // ^.*\.txt$, and ? stands for one character.
        if (tok.IndexOfAny(new[] { '*', '?' }) >= 0)
            t.Re = Rx("^" + Regex.Escape(tok).Replace("\\*", ".*").Replace("\\?", ".") + "$", t.Case);
        else t.Text = tok;
        return t;
    }

    /// <summary>
    /// Compiled for repeated matching; IgnoreCase is added unless case-sensitive.
    /// </summary>
    static Regex Rx(string p, bool cs) => new(p, RegexOptions.Compiled | RegexOptions.CultureInvariant | (cs ? 0 : RegexOptions.IgnoreCase));

    public sealed class Term
    {
        public string Text = "";
        public bool Not, Path, Case, Word;
        public int Dir;                          // 1 폴더 2 파일
        public Regex? Re;
        public HashSet<string>? Exts;
    }
}
