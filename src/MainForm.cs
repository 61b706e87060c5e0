/*
 * Builds and runs the search window: a query box, an exact-match checkbox, a scope picker and a
 * virtual list of hits, backed by an index that is loaded from a cache file or rebuilt in the
 * background. Each edit to the query, checkbox or scope starts a thread-pool search, and the
 * result is shown only if no newer search began meanwhile. Rows are filled lazily from the current
 * result, with per-row items and per-extension icons cached. Rebuilds are single-flight and report
 * throttled progress to the status bar, and the scope filter reuses a bitmask as long as neither
 * the index nor the folder list changes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Threading;
using System.Windows.Forms;

namespace FastFind
{
    sealed class MainForm : Form
    {
        // ---- ui ----
        readonly TextBox box = new TextBox();
        readonly CheckBox chkExact = new CheckBox();
        readonly ComboBox cmbScope = new ComboBox();
        readonly Button btnSettings = new Button();
        // ---- scope ----
        readonly Settings settings = Settings.Load();
        /// <summary>
        /// Guards maskIx, maskKey, mask and maskMissing, which concurrent search tasks read and
        /// replace through GetMask.
        /// </summary>
        readonly object maskLock = new object();
        Index maskIx;
        string maskKey;
        byte[] mask;
        int maskMissing;
        /// <summary>
        /// Set while FillScopes repopulates the combo, so the selection handler neither saves nor
        /// searches for those programmatic changes.
        /// </summary>
        bool fillingScopes;
        readonly BufferedListView list = new BufferedListView();
        readonly StatusStrip status = new StatusStrip();
        readonly ToolStripStatusLabel lblInfo = new ToolStripStatusLabel();
        readonly ToolStripStatusLabel lblAdmin = new ToolStripStatusLabel();
        // ---- state ----
        readonly ImageList icons = new ImageList();
        readonly Dictionary<string, int> iconIdx = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
        /// <summary>
        /// Maps a virtual row index to its built item, and is cleared whenever a new result
        /// replaces res.
        /// </summary>
        readonly Dictionary<int, ListViewItem> itemCache = new Dictionary<int, ListViewItem>();
        readonly bool elevated = Builder.IsElevated();
        readonly string cacheFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                 "FastFind", "index.bin");
        /// <summary>
        /// Volatile because the rebuild task writes it on a pool thread while the UI thread and
        /// search tasks read it.
        /// </summary>
        volatile Index ix;
        SearchResult res = new SearchResult();
        /// <summary>
        /// Generation counter: each StartSearch takes the next value, and a finished search whose
        /// value is no longer current is discarded.
        /// </summary>
        int gen;
        /// <summary>
        /// 0 or 1, set through Interlocked.Exchange, so only one rebuild runs at a time.
        /// </summary>
        int building;
        /// <summary>
        /// Environment.TickCount of the last progress update passed to the UI, used to throttle
        /// updates to one per 200 ms.
        /// </summary>
        long lastProgress;
        string buildText = "";
        double lastBuildSec;

        public MainForm(string initial)
        {
            Text = "FastFind – חיפוש קבצים";
            try { Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath); } catch { }
            Font = new Font("Segoe UI", 10F);
            ClientSize = new Size(1100, 680);
            StartPosition = FormStartPosition.CenterScreen;
            // Lets the form's KeyDown see F5 even while the text box or list has focus.
            KeyPreview = true;

            var top = new Panel { Dock = DockStyle.Top, Height = 44, Padding = new Padding(8, 8, 8, 4) };
            chkExact.Text = "חיפוש מדויק";
            chkExact.AutoSize = true; chkExact.Dock = DockStyle.Right;
            chkExact.RightToLeft = RightToLeft.Yes; chkExact.Padding = new Padding(10, 2, 0, 0);
            box.Dock = DockStyle.Fill; box.Font = new Font("Segoe UI", 12F);
            cmbScope.DropDownStyle = ComboBoxStyle.DropDownList;
            cmbScope.Dock = DockStyle.Right; cmbScope.Width = 190;
            cmbScope.RightToLeft = RightToLeft.Yes; cmbScope.Font = new Font("Segoe UI", 11F);
            btnSettings.Text = "⚙ הגדרות"; btnSettings.Dock = DockStyle.Right; btnSettings.Width = 100;
            btnSettings.Click += delegate { OpenSettings(); };
            var split = new Panel { Dock = DockStyle.Right, Width = 8 };
            var split2 = new Panel { Dock = DockStyle.Right, Width = 8 };
            top.Controls.Add(box); top.Controls.Add(chkExact); top.Controls.Add(split);
            top.Controls.Add(cmbScope); top.Controls.Add(split2); top.Controls.Add(btnSettings);
            // Filled before the SelectedIndexChanged handler is attached, so the initial selection
            // does not save settings or search.
            FillScopes();
            cmbScope.SelectedIndexChanged += delegate
            {
                if (fillingScopes) return;
                // Index 0 is the whole-computer entry, stored as an empty Last; any other entry is
                // saved by its scope name.
                settings.Last = cmbScope.SelectedIndex > 0 ? (string)cmbScope.SelectedItem : "";
                settings.Save();
                StartSearch(); box.Focus();
            };

            list.Dock = DockStyle.Fill;
            list.View = View.Details;
            list.VirtualMode = true;
            list.FullRowSelect = true;
            list.HideSelection = false;
            list.MultiSelect = false;
            list.BorderStyle = BorderStyle.None;
            list.Columns.Add("שם", 320);
            list.Columns.Add("תיקייה", 480);
            list.Columns.Add("גודל", 90, HorizontalAlignment.Right);
            list.Columns.Add("תאריך שינוי", 170);
            icons.ColorDepth = ColorDepth.Depth32Bit;
            icons.ImageSize = SystemInformation.SmallIconSize;
            list.SmallImageList = icons;
            list.RetrieveVirtualItem += OnRetrieve;
            list.DoubleClick += delegate { OpenSelected(); };
            list.KeyDown += OnListKey;

            var menu = new ContextMenuStrip { RightToLeft = RightToLeft.Yes };
            menu.Items.Add("פתח", null, delegate { OpenSelected(); });
            menu.Items.Add("פתח את התיקייה שבה הקובץ", null, delegate { RevealSelected(); });
            menu.Items.Add("העתק נתיב מלא", null, delegate { CopySelected(true); });
            menu.Items.Add("העתק שם", null, delegate { CopySelected(false); });
            list.ContextMenuStrip = menu;

            lblInfo.Spring = true; lblInfo.TextAlign = ContentAlignment.MiddleLeft;
            lblAdmin.Text = "⚡ הפעל כמנהל (אינדקס מלא תוך שניות)";
            lblAdmin.IsLink = true; lblAdmin.Visible = !elevated;
            lblAdmin.Click += delegate { RestartAsAdmin(); };
            status.Items.Add(lblInfo); status.Items.Add(lblAdmin);
            status.RightToLeft = RightToLeft.Yes;

            Controls.Add(list); Controls.Add(top); Controls.Add(status);
            // Puts the fill-docked list first in z-order, so it takes only the space left by the
            // top panel and status strip.
            list.BringToFront();

            box.TextChanged += delegate { StartSearch(); };
            chkExact.CheckedChanged += delegate { StartSearch(); box.Focus(); };
            box.KeyDown += OnBoxKey;
            KeyDown += delegate(object s, KeyEventArgs e)
            {
                if (e.KeyCode == Keys.F5) { Rebuild(); e.Handled = true; }
            };
            // Loading waits until the window has been shown, so the form paints before the cache
            // is read.
            Shown += delegate { box.Focus(); LoadIndex(); };
            // The resulting TextChanged calls StartSearch while ix is still null, so it returns at
            // once; LoadIndex searches again once an index exists.
            if (!string.IsNullOrEmpty(initial)) box.Text = initial;
            lblInfo.Text = "טוען אינדקס…";
        }

        // ------------------------------------------------------------- index

        void LoadIndex()
        {
            // Reads the cache on a pool thread, then moves back to the UI thread to install it and
            // decide whether to rebuild.
            System.Threading.Tasks.Task.Factory.StartNew(delegate
            {
                var loaded = Index.Load(cacheFile);
                BeginInvoke((Action)(delegate
                {
                    if (loaded != null) { ix = loaded; StartSearch(); }
                    // Rebuilds when there is no cache, when the settings ask for a refresh on
                    // every start, or when elevated and the cached index is over 24 hours old. A
                    // stale cache is still installed first, so searching works while the new index
                    // is built.
                    bool stale = loaded == null
                        || settings.RefreshOnStart
                        || (elevated && (DateTime.Now - loaded.Built).TotalHours > 24);
                    if (stale) Rebuild();
                }));
            });
        }

        void Rebuild()
        {
            // If a build is already running the flag is already 1, so this call returns without
            // starting a second one; the finally block below resets it.
            if (Interlocked.Exchange(ref building, 1) == 1) return;
            buildText = "בונה אינדקס…";
            UpdateStatus();
            // Copies the drive list on the UI thread, so the build task does not read settings
            // that the settings dialog may change.
            var drives = new List<string>(settings.Drives);
            System.Threading.Tasks.Task.Factory.StartNew(delegate
            {
                try
                {
                    var sw = Stopwatch.StartNew();
                    var built = Builder.Build(elevated, null, drives, delegate(int count)
                    {
                        long now = Environment.TickCount;
                        // Drops progress callbacks that come within 200 ms of the last one passed
                        // on, so the UI queue is not flooded.
                        if (now - Interlocked.Read(ref lastProgress) < 200) return;
                        Interlocked.Exchange(ref lastProgress, now);
                        try
                        {
                            // The try/catch swallows BeginInvoke failures, such as once the form's
                            // window no longer exists.
                            BeginInvoke((Action)delegate
                            {
                                buildText = "בונה אינדקס… " + count.ToString("N0");
                                UpdateStatus();
                            });
                        }
                        catch { }
                    });
                    // Published before the save, so searches use the new index even if writing the
                    // cache fails.
                    ix = built;
                    try { built.Save(cacheFile); } catch { }
                    double sec = sw.Elapsed.TotalSeconds;
                    try
                    {
                        BeginInvoke((Action)delegate
                        {
                            buildText = "";
                            lastBuildSec = sec;
                            // StartSearch is given a new index here, which also refreshes the
                            // status through its continuation.
                            StartSearch();
                        });
                    }
                    catch { }
                }
                catch (Exception ex)
                {
                    try
                    {
                        BeginInvoke((Action)delegate
                        {
                            buildText = "שגיאה בבניית האינדקס: " + ex.Message;
                            UpdateStatus();
                        });
                    }
                    catch { }
                }
                finally
                {
                    building = 0;
                }
            });
        }

        /// <summary>
        /// Builds the status text from three optional parts: build progress or error, result count
        /// and note (only when the query has non-blank text), and index size, build time and last
        /// build duration.
        /// </summary>
        void UpdateStatus()
        {
            var sb = new System.Text.StringBuilder();
            if (buildText.Length > 0) sb.Append(buildText).Append("   |   ");
            if (box.Text.Trim().Length > 0)
            {
                sb.Append(res.Items.Length.ToString("N0")).Append(" תוצאות (")
                  .Append(res.Ms.ToString("0.#")).Append(" אלפיות שנייה)");
                if (res.Note.Length > 0) sb.Append("   |   ").Append(res.Note);
                sb.Append("   |   ");
            }
            var i = ix;
            if (i != null)
            {
                sb.Append(i.Count.ToString("N0")).Append(" פריטים באינדקס, עודכן ")
                  .Append(i.Built.ToString("dd/MM HH:mm"));
                if (lastBuildSec > 0) sb.Append(" (נבנה ב-").Append(lastBuildSec.ToString("0.#")).Append(" שניות)");
            }
            lblInfo.Text = sb.ToString();
        }

        // ------------------------------------------------------------- scopes

        void FillScopes()
        {
            // Rebuilding the list resets the selection to the whole-computer entry unless a scope
            // still has the name saved in Last.
            fillingScopes = true;
            cmbScope.Items.Clear();
            cmbScope.Items.Add("כל המחשב");
            int si = 0;
            foreach (Scope s in settings.Scopes)
            {
                cmbScope.Items.Add(s.Name);
                if (s.Name == settings.Last) si = cmbScope.Items.Count - 1;
            }
            cmbScope.SelectedIndex = si;
            // When the saved scope name no longer exists, Last is cleared so it stops pointing at
            // a removed scope.
            if (si == 0) settings.Last = "";
            fillingScopes = false;
        }

        Scope CurrentScope()
        {
            // Combo entries are offset by one from settings.Scopes because entry 0 is the
            // whole-computer choice; that choice and any out-of-range index give null.
            int i = cmbScope.SelectedIndex - 1;
            return (i >= 0 && i < settings.Scopes.Count) ? settings.Scopes[i] : null;
        }

        void OpenSettings()
        {
            using (var f = new SettingsForm(settings))
            {
                if (f.ShowDialog(this) != DialogResult.OK) return;
                FillScopes();
                // Scopes are refilled first, so the search that follows uses the possibly renamed
                // or removed scope.
                if (f.RebuildRequested) Rebuild();
                StartSearch();
            }
            box.Focus();
        }

        /// <summary>
        /// Returns a mask reused for as long as both the index instance and the ordered folder list
        /// are unchanged. For example, folders A and B give the key "A|B", so a new index after a
        /// rebuild or a change to the list builds a new mask.
        /// </summary>
        byte[] GetMask(Index i, List<string> folders, out int missing)
        {
            string key = string.Join("|", folders);
            lock (maskLock)
            {
                if (!ReferenceEquals(maskIx, i) || maskKey != key)
                {
                    mask = Searcher.BuildMask(i, folders, out maskMissing);
                    maskIx = i; maskKey = key;
                }
                missing = maskMissing;
                return mask;
            }
        }

        void StartSearch()
        {
            // Increments the generation before the null check, so a search finishing after this
            // call is discarded even when no new search starts.
            int my = ++gen;
            var i = ix;
            if (i == null) return;
            string q = box.Text;
            bool exact = chkExact.Checked;
            // Reads every UI value here on the UI thread, and copies the folder list so the task
            // does not share the scope's list.
            Scope sc = CurrentScope();
            string scName = sc == null ? null : sc.Name;
            List<string> scFolders = sc == null ? null : new List<string>(sc.Folders);
            System.Threading.Tasks.Task.Factory.StartNew(delegate
            {
                if (scFolders == null)
                {
                    return Searcher.Run(i, q, exact, null);
                }
                int missing;
                byte[] m = GetMask(i, scFolders, out missing);
                var r = Searcher.Run(i, q, exact, m);
                string note = "בתוך: " + scName;
                // When every folder of the scope is missing the note suggests rebuilding with F5;
                // otherwise it gives the count, e.g. 1 of 3 missing gives "(1 …)".
                if (missing > 0)
                    note += missing == scFolders.Count
                        ? " (התיקיות שלו לא נמצאות באינדקס – F5 לבנייה מחדש)"
                        : " (" + missing + " תיקיות לא נמצאות באינדקס)";
                r.Note = r.Note.Length > 0 ? note + "   |   " + r.Note : note;
                return r;
            }).ContinueWith(delegate(System.Threading.Tasks.Task<SearchResult> t)
            {
                // Runs on the UI thread; results from a superseded search or a closed form are
                // dropped.
                if (my != gen || IsDisposed) return;
                // The Task wraps the search's exception in an AggregateException, so its
                // InnerException holds the message.
                if (t.Exception != null) { lblInfo.Text = "שגיאה: " + t.Exception.InnerException.Message; return; }
                res = t.Result;
                itemCache.Clear();
                list.SelectedIndices.Clear();
                // Changing the virtual size makes the list ask OnRetrieve for rows again; the item
                // cache was cleared first, so no row from the old result is reused.
                list.VirtualListSize = res.Items.Length;
                if (res.Items.Length > 0) list.EnsureVisible(0);
                list.Invalidate();
                UpdateStatus();
            }, System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext());
        }

        /// <summary>
        /// Builds the row for a virtual index on demand: name and folder come from the index, while
        /// size and date come from the file system at display time.
        /// </summary>
        void OnRetrieve(object s, RetrieveVirtualItemEventArgs e)
        {
            ListViewItem cached;
            if (itemCache.TryGetValue(e.ItemIndex, out cached)) { e.Item = cached; return; }
            var r = res;
            if (e.ItemIndex < 0 || e.ItemIndex >= r.Items.Length)
            {
                // An index outside the result gets a blank row, since the event requires e.Item to
                // be set.
                e.Item = new ListViewItem(new string[] { "", "", "", "" });
                return;
            }
            int id = r.Items[e.ItemIndex];
            // Reads through the index the result refers to, so rows match the result even after ix
            // is replaced by a rebuild.
            var i = r.Ix;
            string name = i.GetName(id), dir = i.GetDir(id);
            string size = "", date = "";
            bool d = i.IsDir(id);
            string full = i.GetPath(id);
            try
            {
                if (d)
                {
                    var di = new DirectoryInfo(full);
                    if (di.Exists) date = di.LastWriteTime.ToString("dd/MM/yyyy HH:mm");
                }
                else
                {
                    var fi = new FileInfo(full);
                    if (fi.Exists)
                    {
                        size = FormatSize(fi.Length);
                        date = fi.LastWriteTime.ToString("dd/MM/yyyy HH:mm");
                    }
                }
            }
            catch { }
            var it = new ListViewItem(new string[] { name, dir, size, date }, IconFor(name, d));
            // Caps memory by dropping the whole cache once it holds more than 5000 rows, not by
            // evicting single entries.
            if (itemCache.Count > 5000) itemCache.Clear();
            itemCache[e.ItemIndex] = it;
            e.Item = it;
        }

        /// <summary>
        /// Binary units: 1536 bytes gives "1.5 KB", and 5,368,709,120 bytes gives "5 GB".
        /// </summary>
        static string FormatSize(long b)
        {
            if (b < 1024) return b + " B";
            if (b < 1024 * 1024) return (b / 1024.0).ToString("0.#") + " KB";
            if (b < 1024L * 1024 * 1024) return (b / (1024.0 * 1024)).ToString("0.#") + " MB";
            return (b / (1024.0 * 1024 * 1024)).ToString("0.##") + " GB";
        }

        int IconFor(string name, bool isDir)
        {
            string ext = isDir ? "<dir>" : Path.GetExtension(name);
            if (string.IsNullOrEmpty(ext)) ext = "<none>";
            int idx;
            if (iconIdx.TryGetValue(ext, out idx)) return idx;
            idx = -1;
            try
            {
                var info = new Native.SHFILEINFO();
                // With SHGFI_USEFILEATTRIBUTES the shell picks the icon from the given name and
                // attributes without touching a real file, so a made-up name such as "x.pdf" is
                // enough.
                Native.SHGetFileInfo(isDir ? "folder" : ("x" + (ext[0] == '.' ? ext : "")),
                    isDir ? Native.FILE_ATTRIBUTE_DIRECTORY : Native.FILE_ATTRIBUTE_NORMAL,
                    ref info, System.Runtime.InteropServices.Marshal.SizeOf(info),
                    Native.SHGFI_ICON | Native.SHGFI_SMALLICON | Native.SHGFI_USEFILEATTRIBUTES);
                if (info.hIcon != IntPtr.Zero)
                {
                    // The clone is a copy the ImageList can keep, so the native handle can be
                    // destroyed right after.
                    using (Icon ic = (Icon)Icon.FromHandle(info.hIcon).Clone())
                        icons.Images.Add(ic);
                    Native.DestroyIcon(info.hIcon);
                    idx = icons.Images.Count - 1;
                }
            }
            catch { }
            // A failed lookup is cached as -1 (no image), so that extension is not retried for
            // every row.
            iconIdx[ext] = idx;
            return idx;
        }

        string SelectedPath(bool nameOnly)
        {
            if (res.Items.Length == 0) return null;
            // With nothing selected, the first row is used, so Enter in the query box opens the
            // top hit.
            int sel = list.SelectedIndices.Count > 0 ? list.SelectedIndices[0] : 0;
            if (sel >= res.Items.Length) return null;
            return nameOnly ? res.Ix.GetName(res.Items[sel]) : res.Ix.GetPath(res.Items[sel]);
        }

        void OpenSelected()
        {
            string p = SelectedPath(false);
            if (p == null) return;
            try
            {
                // Opening the path through explorer.exe instead of directly.
                if (elevated) // shell-open a file from an elevated process can fail; explorer handles it
                    Process.Start("explorer.exe", "\"" + p + "\"");
                else
                    Process.Start(p);
            }
            catch (Exception ex)
            {
                MessageBox.Show(this, ex.Message, "לא נפתח", MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        void RevealSelected()
        {
            string p = SelectedPath(false);
            if (p == null) return;
            try { Process.Start("explorer.exe", "/select,\"" + p + "\""); } catch { }
        }

        void CopySelected(bool full)
        {
            string p = SelectedPath(!full);
            if (p == null) return;
            try { Clipboard.SetText(p); } catch { }
        }

        void OnBoxKey(object s, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Down && res.Items.Length > 0)
            {
                list.Focus();
                if (list.SelectedIndices.Count == 0) { list.SelectedIndices.Add(0); list.FocusedItem = list.Items[0]; }
                e.Handled = true;
            }
            else if (e.KeyCode == Keys.Enter)
            {
                if (e.Control) RevealSelected(); else OpenSelected();
                // SuppressKeyPress stops the key from also reaching the text box as a character.
                e.Handled = e.SuppressKeyPress = true;
            }
            else if (e.KeyCode == Keys.Escape)
            {
                box.Clear(); e.Handled = e.SuppressKeyPress = true;
            }
        }

        void OnListKey(object s, KeyEventArgs e)
        {
            if (e.KeyCode == Keys.Enter)
            {
                if (e.Control) RevealSelected(); else OpenSelected();
                e.Handled = true;
            }
            else if (e.Control && e.KeyCode == Keys.C) { CopySelected(true); e.Handled = true; }
            else if (e.KeyCode == Keys.Escape)
            {
                box.Focus(); box.SelectAll(); e.Handled = true;
            }
        }

        void RestartAsAdmin()
        {
            try
            {
                var psi = new ProcessStartInfo(Application.ExecutablePath);
                psi.Verb = "runas"; psi.UseShellExecute = true;
                // Quotes are removed so the query stays a single argument, which MainForm receives
                // as its initial text; trailing backslashes are doubled so they don't escape the closing quote.
                string q = box.Text.Replace("\"", "");
                // The subtraction counts trailing backslashes: for a query ending in one
                // backslash, one more is added, so the closing quote is not escaped.
                if (box.Text.Length > 0) psi.Arguments = "\"" + q + new string('\\', q.Length - q.TrimEnd('\\').Length) + "\"";
                Process.Start(psi);
                // Closes this window only once Process.Start has returned; if elevation is
                // declined, the exception is swallowed and this instance stays open.
                Close();
            }
            catch { }
        }
    }
}
