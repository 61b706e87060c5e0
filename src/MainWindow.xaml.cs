/*
 * Hosts the search window: each keystroke or option change calls Search, which cancels any earlier
 * run, queries and optionally sorts the shared Catalog on a worker thread, and shows the rows and
 * a status line. The list's selection drives the file actions, such as open, rename, delete to the
 * recycle bin, clipboard, copy or move, and export, and each change to disk triggers a delayed
 * re-search. Bookmarks are saved to one JSON file under the user's application data and rebuilt
 * into two menus. The first window opened becomes the tray's main window, which hides on close
 * instead of closing.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;
using Microsoft.VisualBasic.FileIO;

namespace FastFind;

public partial class MainWindow : Window
{
	/// <summary>
	/// Maps each column's binding path to its header text; SetSort looks every column up here, so
	/// each column's binding path must be a key.
	/// </summary>
	static readonly Dictionary<string, string> Titles = new()
	{
		["Name"] = "Name", ["Dir"] = "Path", ["Size"] = "Size", ["Modified"] = "Date Modified",
	};

	// shared across all windows
	static readonly string BookFile = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FastFind", "bookmarks.json");
	/// <summary>
	/// Belongs to the most recent Search; a new search cancels it before starting its own.
	/// </summary>
	CancellationTokenSource? cts;
	readonly Action changed;
	readonly bool isMain;
	string? sortCol;
	bool desc;

	protected override void OnClosing(CancelEventArgs e)
	{
		// The main window only hides while the tray is not quitting, so the tray can show it
		// again.
		if (isMain && !Tray.Quitting) { e.Cancel = true; Hide(); }
		base.OnClosing(e);
	}

	public MainWindow()
	{
		ThemeMode = Theme.Mode;
		InitializeComponent();
		// Only the first window finds the tray inactive, so it alone becomes the main window.
		if (!Tray.Active) { isMain = true; Tray.Init(this); }
		// Catalog.Changed may fire off the UI thread, so the search is queued through the
		// dispatcher.
		changed = () => Dispatcher.BeginInvoke(Search);
		Catalog.Changed += changed;
		// Unhooks the handler so the static event stops calling Search on a closed window.
		Closed += (_, _) => Catalog.Changed -= changed;
		Catalog.Start();

		foreach (var k in Enum.GetValues<FilterKind>())
		{
			var m = new MenuItem { Header = k.ToString(), Tag = k };
			m.Click += (_, _) => F.SelectedItem = k;
			MFilter.Items.Add(m);
		}
		F.ItemsSource = Enum.GetValues<FilterKind>();
		F.SelectedIndex = 0;
		// Header clicks bubble up as button Click events, so one handler on the list catches every
		// column.
		L.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, new RoutedEventHandler(OnHeader));
		LoadBookmarks();
		Loaded += (_, _) => { Q.Focus(); Search(); };
	}

	// ---- query with live options ----
	void OnQuery(object s, EventArgs e) => Search();
	void OnOpt(object s, RoutedEventArgs e) => Search();

	/// <summary>
	/// If the filter box holds no FilterKind, the filter falls back to the enum's zero value.
	/// </summary>
	SearchOptions Opts => new(MCase.IsChecked, MWord.IsChecked, MPath.IsChecked, MRegex.IsChecked, F.SelectedItem is FilterKind k ? k : 0);

	async void Search()
	{
		// Not added yet, or being torn down
		if (!IsLoaded) return;
		cts?.Cancel();
		// The local copy lets the worker and the checks below test this run's token even after a
		// newer search replaces the field.
		var cur = cts = new CancellationTokenSource();
		// Snapshot the UI state before leaving the thread
		var q = Q.Text;
		var col = sortCol;
		var d = desc;
		var capped = false;
		var opts = Opts;
		var sw = Stopwatch.StartNew();
		ResultList list;
		try
		{
			list = await Task.Run(() =>
			{
				var r = Catalog.Search(q, opts, cur.Token);
				if (col is null) return r;
				var sorted = r.Sorted(col, d, cur.Token);
				// Sorted returns null when the result is too large to sort; the unsorted list is
				// shown and the status says so.
				if (sorted is null) capped =  true;
				return sorted ?? r;
			});
		}
		catch when (cur.IsCancellationRequested) { return; }
		catch (ArgumentException ex) { Status.Text = "⚠ " + ex.Message; return; }
		// A newer search may have started during the await; its result wins, so this stale one is
		// dropped.
		if (cur.IsCancellationRequested) return;
		L.ItemsSource = list;
		var warn = Catalog.Errors.Count > 0 ? "  ⚠ " + string.Join("; ", Catalog.Errors) : "";
		// For example "1,204 objects (15 ms) of 480,000", followed by the indexing, sort-cap and
		// catalog error notes when they apply.
		Status.Text = $"{list.Count:N0} objects ({sw.ElapsedMilliseconds} ms) of {Catalog.Total:N0}" + (Catalog.Busy ? "  — indexing…" : "") + (capped ? "  — too many results to sort" : "") + warn;
	}

	// Clicking a column header sorts it (asc, then desc on second click)
	void OnHeader(object s, RoutedEventArgs e)
	{
		// The sort key is the column's binding path, e.g. "Size". Clicking the ascending active
		// column gives descending; any other click gives ascending.
		if (e.OriginalSource is GridViewColumnHeader { Column.DisplayMemberBinding: Binding { Path.Path: var p } })
			SetSort(p, sortCol == p && !desc);
	}

	void OnSortMenu(object s, RoutedEventArgs e)
	{
		// A Tag of "asc" or "desc" changes only the direction, defaulting to Name. Any other Tag
		// is a column key that keeps the current direction.
		var mode = (string)((MenuItem)s).Tag!;
		if (mode == "asc") SetSort(sortCol ?? "Name", false);
		else if (mode == "desc") SetSort(sortCol ?? "Name", true);
		else SetSort(mode, desc);
	}

	void SetSort(string key, bool descending)
	{
		(sortCol, desc) = (key, descending);
		// Every header is rewritten so the arrow leaves the previous column.
		foreach (GridViewColumn c in ((GridView)L.View).Columns)
		{
			var k = ((Binding)c.DisplayMemberBinding).Path.Path;
			c.Header = Titles[k] + (k == key ? (desc ? " ▼" : " ▲") : "");
		}

		Search();
	}

	void OnWinKey(object s, KeyEventArgs e)
	{
		// Requires exactly Ctrl, so Ctrl+Shift combinations fall through to other handlers.
		if (Keyboard.Modifiers != ModifierKeys.Control) return;
		void Toggle(MenuItem m) { m.IsChecked = !m.IsChecked; Search(); }

		switch (e.Key)
		{
			case Key.I: Toggle(MCase); break;
			case Key.B: Toggle(MWord); break;
			case Key.U: Toggle(MPath); break;
			case Key.R: Toggle(MRegex); break;
			case Key.N: OnNewWindow(s, e); break;
			case Key.F: Q.Focus(); Q.SelectAll(); break;
			case Key.Add or Key.OemPlus: Zoom(1); break;
			case Key.Subtract or Key.OemMinus: Zoom(-1); break;
			case Key.D0 or Key.NumPad0: Zoom(0); break;
			// Unmatched keys return before Handled is set, so they still reach the focused
			// control.
			default: return;
		}

		e.Handled = true;
	}

	// Down moves from the box into the list, but only when there is something to select
	void OnQueryKey(object s, KeyEventArgs e)
	{
		if (e.Key == Key.Down && L.Items.Count > 0)
		{
			L.Focus();
			// Keeps an existing selection; with none (-1) it selects the first row.
			L.SelectedIndex = Math.Max(L.SelectedIndex, 0);
			e.Handled = true;
		}
	}

	// ---- file operations on the selection ----
	void OnListKey(object s, KeyEventArgs e)
	{
		var ctrl = Keyboard.Modifiers.HasFlag(ModifierKeys.Control);
		var shift = Keyboard.Modifiers.HasFlag(ModifierKeys.Shift);
		switch (e.Key)
		{
			case Key.Enter: OnOpen(s, e); break;
			case Key.F2: OnRename(s, e); break;
			case Key.Delete: OnDelete(s, e); break;
			// Case guards are tested in order, so Ctrl+Shift+C has to come before the plain Ctrl+C
			// case that would also match it.
			case Key.C when ctrl && shift: OnCopy(s, e); break;
			case Key.C when ctrl: Put(false); break;
			case Key.X when ctrl: Put(true); break;
			// Alt+Enter arrives as Key.System with the real key in SystemKey.
			case Key.System when e.SystemKey == Key.Enter: OnProps(s, e); break;
			default: return;
		}

		e.Handled = true;
	}

	Row? Sel => L.SelectedItem as Row;
	/// <summary>
	/// Copied into a list so that a later ItemsSource swap by a refresh does not change the rows
	/// being processed.
	/// </summary>
	List<Row> Selected => L.SelectedItems.Cast<Row>().ToList();

	void Try(Action a)
	{
		try { a(); }
		catch (Exception ex) { Status.Text = ex.Message; }
		// Refreshes even after a failure, since part of a multi-item action may already have
		// happened.
		Refresh();
	}

	async void Refresh()
	{
		// Waits half a second so the change on disk has a moment to reach the catalog before the
		// list is queried again.
		await Task.Delay(500);
		Search();
	}

	void OnNewWindow(object s, EventArgs e) => new MainWindow().Show();
	void OnClose(object s, RoutedEventArgs e) => Close();
	void OnExit(object s, RoutedEventArgs e) => Tray.Quit();

	void OnOpen(object s, EventArgs e) { if (Sel is { } r) try { Process.Start(new ProcessStartInfo(r.Full) { UseShellExecute = true }); } catch (Exception ex) { Status.Text = ex.Message; } }
	void OnOpenPath(object s, RoutedEventArgs e) { if (Sel is { } r) Process.Start("explorer.exe", $"\"{r.Dir}\""); }
	void OnFolder(object s, RoutedEventArgs e) { if (Sel is { } r) Process.Start("explorer.exe", $"/select,\"{r.Full}\""); }
	void OnOpenWith(object s, RoutedEventArgs e) { if (Sel is { } r) Process.Start("rundll32.exe", $"shell32.dll,OpenAs_RunDLL \"{r.Full}\""); }
	void OnProps(object s, EventArgs e) { if (Sel is { } r) try { Process.Start(new ProcessStartInfo(r.Full) { UseShellExecute = true, Verb = "properties" }); } catch (Exception ex) { Status.Text = ex.Message; } }

	void OnRename(object s, EventArgs e)
	{
		if (Sel is not { } r) return;
		var n = Ask("Rename", r.Name);
		// Blank input, Cancel (null) or an unchanged name does nothing.
		if (string.IsNullOrWhiteSpace(n) || n == r.Name) return;
		// The new name is joined to the same folder, so this renames in place and never moves.
		Try(() => { var d = Path.Combine(r.Dir, n); if (r.IsDir) Directory.Move(r.Full, d); else File.Move(r.Full, d); });
	}

	void OnDelete(object s, EventArgs e)
	{
		var sel = Selected;
		if (sel.Count == 0) return;
		Try(() =>
		{
			// An exception, such as from a cancelled dialog, stops the loop, so later items stay
			// in place and Try shows the message.
			foreach (var r in sel)
				if (r.IsDir) FileSystem.DeleteDirectory(r.Full, UIOption.AllDialogs, RecycleOption.SendToRecycleBin);
				else FileSystem.DeleteFile(r.Full, UIOption.AllDialogs, RecycleOption.SendToRecycleBin);
		});
	}

	async void OnExport(object s, RoutedEventArgs e)
	{
		// CSV by default; TXT gets the bare path list
		if (L.ItemsSource is not ResultList list) return;
		var dlg = new Microsoft.Win32.SaveFileDialog { Filter = "CSV (*.csv)|*.csv|Text (*.txt)|*.txt", FileName = "FastFind" };
		if (dlg.ShowDialog(this) != true) return;
		// FilterIndex counts from 1, so 1 is the CSV entry.
		var csv = dlg.FilterIndex == 1;
		var file = dlg.FileName;
		Status.Text = "Exporting…";
		try
		{
			await Task.Run(() =>
			{
				// UTF-8 with a byte order mark; rows come from the captured list, so searches run
				// during the export do not change it.
				using var w = new StreamWriter(file, false, new UTF8Encoding(true));
				if (csv) w.WriteLine("Name,Path,Size,Date Modified");
				for (var i = 0; i < list.Count; i++)
				{
					var r = new Row(list, i);
					w.WriteLine(csv ? $"{CsvField(r.Name)},{CsvField(r.Dir)},{CsvField(r.Size)},{CsvField(r.Modified)}" : r.Full);
				}
			});
			Status.Text = $"Exported {list.Count:N0} items to {file}";
		}
		catch (Exception ex) { Status.Text = ex.Message; }
	}

	/// <summary>
	/// Always quotes and doubles inner quotes: a"b becomes "a""b".
	/// </summary>
	internal static string CsvField(string v) => '"' + v.Replace("\"", "\"\"") + '"';

	// ---- inputs ----
	string? Ask(string title, string initial)
	{
		var tb = new TextBox { Text = initial, Margin = new(12), MinWidth = 360 };
		var ok = new Button { Content = "OK", IsDefault = true, Width = 80, Margin = new(0, 0, 8, 12) };
		var no = new Button { Content = "Cancel", IsCancel = true, Width = 80, Margin = new(0, 0, 12, 12) };
		var w = new Window
		{
			Title = title, Owner = this, SizeToContent = SizeToContent.WidthAndHeight,
			ResizeMode = ResizeMode.NoResize, WindowStartupLocation = WindowStartupLocation.CenterOwner,
			ShowInTaskbar = false,
			Content = new StackPanel { Children = { tb, new StackPanel { Orientation = Orientation.Horizontal, HorizontalAlignment = HorizontalAlignment.Right, Children = { ok, no } } } }
		};
		ok.Click += (_, _) => w.DialogResult = true;
		w.Loaded += (_, _) => { tb.Focus(); tb.SelectAll(); };
		// Returns null when the dialog is cancelled or closed; OK sets DialogResult, which also
		// closes it.
		return w.ShowDialog() == true ? tb.Text : null;
	}

	// Cut or copy the selection as a file drop list
	void Put(bool cut)
	{
		var sel = Selected;
		if (sel.Count == 0) return;
		var files = new System.Collections.Specialized.StringCollection();
		files.AddRange(sel.Select(r => r.Full).ToArray());
		var d = new DataObject();
		d.SetFileDropList(files);
		// The shell reads this four-byte value to decide whether a paste moves or copies; cut and
		// copy write different values.
		d.SetData("Preferred DropEffect", new MemoryStream([(byte)(cut ? 2 : 1), 0, 0, 0]));
		// Passing true keeps the data on the clipboard after the app exits.
		Clipboard.SetDataObject(d, true);
	}
	void OnCut(object s, RoutedEventArgs e) => Put(true);
	void OnCopyFile(object s, RoutedEventArgs e) => Put(false);

	void OnCopy(object s, EventArgs e) { if (Selected is { Count: > 0 } sel) Clipboard.SetText(string.Join("\r\n", sel.Select(r => r.Full))); }
	void OnCopyName(object s, RoutedEventArgs e) { if (Selected is { Count: > 0 } sel) Clipboard.SetText(string.Join("\r\n", sel.Select(r => r.Name))); }

	void OnSelAll(object s, RoutedEventArgs e) { L.Focus(); L.SelectAll(); }
	void OnInvert(object s, RoutedEventArgs e)
	{
		// Membership is tested by Index, so a row counts as selected whenever its Index matches.
		var selected = L.SelectedItems.Cast<Row>().Select(r => r.Index).ToHashSet();
		L.SelectedItems.Clear();
		foreach (Row r in L.Items) if (!selected.Contains(r.Index)) L.SelectedItems.Add(r);
	}

	void OnCopyTo(object s, RoutedEventArgs e) => Transfer(false);
	void OnMoveTo(object s, RoutedEventArgs e) => Transfer(true);

	void Transfer(bool move)
	{
		var sel = Selected;
		var dlg = new Microsoft.Win32.OpenFolderDialog();
		// Short-circuit: with no selection the folder dialog is never shown.
		if (sel.Count == 0 || dlg.ShowDialog(this) != true) return;
		Try(() =>
		{
			foreach (var r in sel)
			{
				// Each item keeps its name inside the chosen folder.
				var to = Path.Combine(dlg.FolderName, r.Name);
				if (r.IsDir) { if (move) FileSystem.MoveDirectory(r.Full, to, UIOption.AllDialogs); else FileSystem.CopyDirectory(r.Full, to, UIOption.AllDialogs); }
				else if (move) FileSystem.MoveFile(r.Full, to, UIOption.AllDialogs);
				else FileSystem.CopyFile(r.Full, to, UIOption.AllDialogs);
			}
		});
	}

	// ---- view ----
	void OnView(object s, RoutedEventArgs e)
	{
		F.Visibility = MFilterBar.IsChecked ? Visibility.Visible : Visibility.Collapsed;
		SB.Visibility = MStatusBar.IsChecked ? Visibility.Visible : Visibility.Collapsed;
		Topmost = MTop.IsChecked;
	}

	// Setting FontSize on the control inherits down to the grid
	void Zoom(int d) => L.FontSize = d == 0 ? 13 : Math.Clamp(L.FontSize + d, 8, 32);
	void OnZoom(object s, RoutedEventArgs e) => Zoom(int.Parse((string)((MenuItem)s).Tag!));


	void OnSize(object s, RoutedEventArgs e)
	{
		var d = ((string)((MenuItem)s).Tag!).Split('x');
		// A maximized window ignores Width and Height, so it is restored first; the Tag reads like
		// "1024x768".
		WindowState = WindowState.Normal;
		Width = int.Parse(d[0]); Height = int.Parse(d[1]);
	}

	void OnFilterOpened(object s, RoutedEventArgs e)
	{
		// Equals compares the boxed enum values, so only the current filter gets a check mark.
		foreach (MenuItem m in MFilter.Items) m.IsChecked = Equals(m.Tag, F.SelectedItem);
	}

	record Bookmark(string Name, string Query, SearchOptions Opts);

	// ---- bookmarks ----
	List<Bookmark> marks = [];

	void LoadBookmarks()
	{
		// A missing or unreadable file is ignored and the list stays as it was, initially empty.
		try { marks = JsonSerializer.Deserialize<List<Bookmark>>(File.ReadAllText(BookFile)) ?? []; }
		catch { }
		RebuildBookmarks();
	}

	void SaveBookmarks()
	{
		try { Directory.CreateDirectory(Path.GetDirectoryName(BookFile)!); File.WriteAllText(BookFile, JsonSerializer.Serialize(marks)); }
		catch (Exception ex) { Status.Text = ex.Message; }
		RebuildBookmarks();
	}

	void RebuildBookmarks()
	{
		// keep the fixed entries, drop previously-generated ones
		while (MBook.Items.Count > 3) MBook.Items.RemoveAt(3);
		MBookRm.Items.Clear();
		foreach (var b in marks)
		{
			// WPF treats a single underscore as an access-key marker, so doubling it shows the
			// name literally.
			var name = b.Name.Replace("_", "__");
			var open = new MenuItem { Header = name };
			open.Click += (_, _) => ApplyBookmark(b);
			MBook.Items.Add(open);
			var del = new MenuItem { Header = name };
			// List.Remove uses record value equality, so if two bookmarks are identical the first
			// one goes.
			del.Click += (_, _) => { marks.Remove(b); SaveBookmarks(); };
			MBookRm.Items.Add(del);
		}
	}

	void ApplyBookmark(Bookmark b)
	{
		MCase.IsChecked = b.Opts.MatchCase; MWord.IsChecked = b.Opts.WholeWord; MPath.IsChecked = b.Opts.MatchPath; MRegex.IsChecked = b.Opts.UseRegex;
		F.SelectedItem = b.Opts.Filter;
		Q.Text = b.Query;
		Search();
	}

	void OnBookAdd(object s, RoutedEventArgs e)
	{
		var name = Ask("Add to bookmarks", Q.Text);
		if (string.IsNullOrWhiteSpace(name)) return;
		// Stores the live options, so the bookmark restores case, word, path, regex and filter
		// together.
		marks.Add(new(name, Q.Text, Opts));
		SaveBookmarks();
	}

	// ---- tools / help ----
	void OnMenuOpened(object s, RoutedEventArgs e)
	{
		MDark.IsChecked = Theme.Dark;
		// SubmenuOpened bubbles from every menu; the startup state is read only when Tools itself
		// opens.
		if (e.OriginalSource == MTools)
		{
			MAuto.IsChecked = Startup.Enabled;
		}
	}
	void OnDark(object s, RoutedEventArgs e) => Theme.Set(MDark.IsChecked);
	void OnAuto(object s, RoutedEventArgs e)
	{
		try { Startup.Set(MAuto.IsChecked); }
		catch (Exception ex) { MAuto.IsChecked = Startup.Enabled; Status.Text = ex.Message; }
	}

	void OnRebuild(object s, RoutedEventArgs e)
	{
		// cmd waits about two seconds by pinging localhost, then launches this executable again,
		// giving this process time to quit first.
		Process.Start(new ProcessStartInfo("cmd.exe", $"/c ping -n 3 127.0.0.1 >nul & \"{Environment.ProcessPath}\"") { CreateNoWindow = true, UseShellExecute = false });
		Tray.Quit();
	}

	void OnSyntax(object s, RoutedEventArgs e) => MessageBox.Show(this,
		"space        AND\n|            OR\n!             NOT\n\"a b\"        exact phrase\n* ?           wildcards (match whole name)\next:a;b       extension\nfile: folder:  files / folders only\npath:         match path for this term\ncase: nocase: ww:   per-term case / whole word\nregex:        per-term regular expression\n\nSearch > Enable Regex treats the whole input as one regular expression.\nA term containing \\ is matched against the full path.", "Search Syntax");
	void OnAbout(object s, RoutedEventArgs e) => MessageBox.Show(this, "FastFind\nNTFS MFT / USN journal file search.", "About FastFind");
}
