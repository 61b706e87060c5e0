using System;
using System.IO;
using System.Linq;
using System.Windows.Forms;
using Xunit;
using static FastFind.Tests.TestEnv;

namespace FastFind.Tests
{
    public class WindowTests
    {
        public WindowTests() { UseFormsContext(); Environment.CurrentDirectory = Root; }

        static void Key(object form, string handler, Keys keys) => Call(form, handler, null, new KeyEventArgs(keys));

        /// <summary>An explorer.exe first on PATH that writes down what it was asked for.</summary>
        static string FakeExplorer()
        {
            string dir = Tree(), log = Path.Combine(dir, "log");
            File.WriteAllText(Path.Combine(dir, "explorer.exe"), "#!/bin/sh\necho \"$@\" >> \"" + log + "\"\n");
            System.Diagnostics.Process.Start("chmod", "+x \"" + Path.Combine(dir, "explorer.exe") + "\"").WaitForExit();
            Environment.SetEnvironmentVariable("PATH", dir + ":" + Environment.GetEnvironmentVariable("PATH"));
            return log;
        }

        static string[] Lines(string log, int n)
        {
            Until(() => File.Exists(log) && File.ReadAllLines(log).Length >= n);
            return File.ReadAllLines(log);
        }

        [Fact]
        public void Search_as_you_type_with_list_status_keys_and_menu()
        {
            string a = Tree("notes/plan.txt", "plan.md", "other.txt");
            Builder.Build(false, new[] { a }, null, null).Save(Cache);
            string log = FakeExplorer();
            using (var f = new MainForm(null))
            {
                f.Show();
                Until(() => Get<Index>(f, "ix") != null);
                var box = Get<TextBox>(f, "box");
                var list = Get<ListView>(f, "list");
                var info = Get<ToolStripStatusLabel>(f, "lblInfo");
                box.Text = "plan";
                Until(() => list.VirtualListSize == 2);
                var row = list.Items[0];
                Assert.Equal(new[] { "plan.md", a, "7 B" }, row.SubItems.Cast<ListViewItem.ListViewSubItem>().Take(3).Select(s => s.Text));
                Assert.Equal(File.GetLastWriteTime(Path.Combine(a, "plan.md")).ToString("dd/MM/yyyy HH:mm"), row.SubItems[3].Text);
                Assert.StartsWith("2 תוצאות", info.Text);
                Assert.Contains("5 פריטים באינדקס", info.Text);

                Key(f, "OnBoxKey", Keys.Down);
                Assert.Equal(0, list.SelectedIndices[0]);
                string path = a + @"\plan.md";
                Key(f, "OnBoxKey", Keys.Enter);
                Lines(log, 1);
                Key(f, "OnListKey", Keys.Enter | Keys.Control);
                Lines(log, 2);
                list.ContextMenuStrip.Items[0].PerformClick();
                Lines(log, 3);
                list.ContextMenuStrip.Items[1].PerformClick();
                Assert.Equal(new[] { path, "/select," + path, path, "/select," + path }, Lines(log, 4));
                Key(f, "OnListKey", Keys.C | Keys.Control);
                Assert.Equal(path, Clipboard.GetText());
                list.ContextMenuStrip.Items[3].PerformClick();
                Assert.Equal("plan.md", Clipboard.GetText());
                list.ContextMenuStrip.Items[2].PerformClick();
                Assert.Equal(path, Clipboard.GetText());

                Get<CheckBox>(f, "chkExact").Checked = true;
                box.Text = "plan.txt";
                Until(() => list.VirtualListSize == 1 && info.Text.Contains("חיפוש מדויק"));
                Key(f, "OnBoxKey", Keys.Escape);
                Assert.Equal("", box.Text);
            }
        }

        [Fact]
        public void Scope_combo_limits_the_search_and_notes_missing_folders()
        {
            string a = Path.GetFileName(Tree("in/x.txt", "out/x.txt"));
            Builder.Build(false, new[] { a }, null, null).Save(Cache);
            var s = new Settings();
            s.Scopes.Add(new Scope { Name = "Inner", Folders = { a + @"\in" } });
            s.Scopes.Add(new Scope { Name = "Gone", Folders = { a + @"\gone" } });
            s.Last = "Inner";
            s.Save();
            using (var f = new MainForm("x.txt"))
            {
                f.Show();
                var list = Get<ListView>(f, "list");
                var info = Get<ToolStripStatusLabel>(f, "lblInfo");
                var combo = Get<ComboBox>(f, "cmbScope");
                Assert.Equal(new[] { "כל המחשב", "Inner", "Gone" }, combo.Items.Cast<string>());
                Assert.Equal(1, combo.SelectedIndex);
                Until(() => list.VirtualListSize == 1 && info.Text.Contains("בתוך: Inner"));
                Assert.Equal(a + @"\in", list.Items[0].SubItems[1].Text);
                combo.SelectedIndex = 2;
                Until(() => list.VirtualListSize == 0 && info.Text.Contains("בתוך: Gone (התיקיות שלו לא נמצאות באינדקס"));
                Assert.Contains("last=Gone", File.ReadAllText(Path.Combine(Path.GetDirectoryName(Cache), "settings.txt")));
                combo.SelectedIndex = 0;
                Until(() => list.VirtualListSize == 2);
            }
            File.Delete(Path.Combine(Path.GetDirectoryName(Cache), "settings.txt"));
        }

        [Fact]
        public void F5_rebuilds_in_the_background_and_writes_the_cache()
        {
            Builder.Build(false, new[] { Tree("a.txt") }, null, null).Save(Cache);
            var before = File.GetLastWriteTimeUtc(Cache);
            using (var f = new MainForm(null))
            {
                f.Show();
                Until(() => Get<Index>(f, "ix") != null);
                var loaded = Get<Index>(f, "ix");
                Call(f, "OnKeyDown", new KeyEventArgs(Keys.F5));
                Until(() => Get<int>(f, "building") == 0 && !ReferenceEquals(Get<Index>(f, "ix"), loaded), 120000);
                Until(() => Get<ToolStripStatusLabel>(f, "lblInfo").Text.Contains("(נבנה ב-"));
                Assert.NotEqual(before, File.GetLastWriteTimeUtc(Cache));
                Assert.Equal(Get<Index>(f, "ix").Count, Index.Load(Cache).Count);
            }
        }

        [Fact]
        public void Settings_dialog_edits_checks_and_saves()
        {
            string settingsFile = Path.Combine(Path.GetDirectoryName(Cache), "settings.txt");
            File.Delete(settingsFile);
            string folder = Tree("f/"), f1 = Path.Combine(folder, "f");
            var s = Settings.Load();
            using (var d = new SettingsForm(s))
            {
                d.Show();
                var name = Get<TextBox>(d, "txtName");
                var folders = Get<ListBox>(d, "lstFolders");
                var drives = Get<CheckedListBox>(d, "lstDrives");
                Assert.NotEmpty(drives.Items); // a fixed drive such as /C (see README)
                Call(d, "NewScope");
                Assert.Contains("אין אף תיקייה", MessageOf(() => Call(d, "SaveAndClose")));
                Assert.Contains("התיקייה לא קיימת", MessageOf(() => Call(d, "AddPath", folder + "/missing")));
                Call(d, "AddPath", " \"" + folder + "/\" ");
                Call(d, "AddPath", f1);
                Assert.Equal(new[] { folder, f1 }, folders.Items.Cast<string>());
                folders.SelectedIndex = 1;
                Call(d, "RemoveFolder");
                name.Text = " ";
                Assert.Contains("בלי שם", MessageOf(() => Call(d, "SaveAndClose")));
                name.Text = "Work";
                Call(d, "NewScope");
                name.Text = "work";
                Call(d, "AddPath", f1);
                Assert.Contains("באותו שם: work", MessageOf(() => Call(d, "SaveAndClose")));
                Call(d, "DeleteScope");
                for (int i = 0; i < drives.Items.Count; i++) drives.SetItemChecked(i, false);
                Assert.Contains("לפחות כונן", MessageOf(() => Call(d, "SaveAndClose")));
                drives.SetItemChecked(0, true);
                Call(d, "SaveAndClose");
                Assert.Equal(DialogResult.OK, d.DialogResult);
                Assert.Equal(drives.Items.Count > 1, d.RebuildRequested);
            }
            var back = Settings.Load();
            Assert.Equal("Work", back.Scopes.Single().Name);
            Assert.Equal(new[] { folder }, back.Scopes[0].Folders);
            using (var d = new SettingsForm(back))
            {
                d.Show();
                Call(d, "DeleteScope");
                ((Button)d.CancelButton).PerformClick();
                Assert.Equal(DialogResult.Cancel, d.DialogResult);
            }
            Assert.Single(Settings.Load().Scopes);
            File.Delete(settingsFile);
        }
    }
}
