/*
 * Edits a Settings object in a modal dialog: which fixed drives to index, whether to rebuild on
 * start, and a list of named saved searches (scopes), each holding folders. The constructor fills
 * a working list from Clone of each scope, and only SaveAndClose writes that list back, after
 * validating it, and then calls Save. The scopes list and the lstScopes items share indices, which
 * NewScope, DeleteScope and the name handler keep in step, and Current maps the selected index
 * back to a scope. The loading flag stops ShowScope and the name handler from reacting to changes
 * they make themselves.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace FastFind
{
    internal sealed class SettingsForm : Form
    {
        /// <summary>
        /// Set by the rebuild button, or by SaveAndClose when the drive selection differs from the
        /// stored one; it is public so it can be read after the dialog closes.
        /// </summary>
        public bool RebuildRequested;
        private readonly Settings settings;
        private readonly List<Scope> scopes = new List<Scope>(); // working copy
        private readonly List<string> driveLetters = new List<string>(); // fixed, ready drives, e.g. "C:"
        /// <summary>
        /// True while code is itself changing txtName or a lstScopes item, so ShowScope and the
        /// TextChanged handler return without acting on that change.
        /// </summary>
        private bool loading;

        private readonly CheckedListBox lstDrives = new CheckedListBox();
        private readonly CheckBox chkRefresh = new CheckBox();
        private readonly ListBox lstScopes = new ListBox();
        private readonly TextBox txtName = new TextBox();
        private readonly ListBox lstFolders = new ListBox();
        private readonly TextBox txtPath = new TextBox();
        private readonly Button btnDel = new Button(), btnBrowse = new Button(), btnRemove = new Button(), btnAddPath = new Button();

        public SettingsForm(Settings s)
        {
            settings = s;
            // Edits and deletions affect only these clones until SaveAndClose replaces
            // settings.Scopes with them.
            foreach (Scope sc in s.Scopes) scopes.Add(sc.Clone());

            Text = "הגדרות FastFind";
            // Any failure to extract the icon is ignored, so the dialog still opens with the
            // default icon.
            try { Icon = Icon.ExtractAssociatedIcon(Application.ExecutablePath); } catch { }
            Font = new Font("Segoe UI", 10F);
            AutoScaleDimensions = new SizeF(96F, 96F);
            AutoScaleMode = AutoScaleMode.Dpi;
            ClientSize = new Size(660, 570);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MaximizeBox = false; MinimizeBox = false; ShowInTaskbar = false;
            StartPosition = FormStartPosition.CenterParent;
            RightToLeft = RightToLeft.Yes; RightToLeftLayout = true;

            // --- top: which drives to index ---
            L("", 12, 12);
            lstDrives.SetBounds(12, 38, 636, 76);
            lstDrives.CheckOnClick = true;
            lstDrives.MultiColumn = true;
            lstDrives.ColumnWidth = 200;
            foreach (DriveInfo di in DriveInfo.GetDrives())
            {
                try
                {
                    // Only fixed drives that are ready are listed, and the empty catch skips any
                    // drive whose details throw.
                    if (di.DriveType != DriveType.Fixed || !di.IsReady) continue;
                    // A drive name such as "C:\" becomes "C:".
                    string letter = di.Name.Substring(0, 2);
                    // SaveAndClose reads checked item i as driveLetters[i], which relies on this
                    // list and lstDrives growing together.
                    driveLetters.Add(letter);
                    // An empty s.Drives means all drives, so every drive starts checked; otherwise
                    // only the listed ones are checked, compared case-insensitively.
                    bool chk = s.Drives.Count == 0 || s.Drives.Exists(x => string.Equals(x, letter, StringComparison.OrdinalIgnoreCase));
                    // TotalSize >> 30 divides by 2^30 and rounds down to whole gigabytes, e.g.
                    // 500107862016 bytes shows as 465GB.
                    lstDrives.Items.Add(letter + "  " + di.DriveFormat + "  " + (di.TotalSize >> 30) + "GB", chk);
                }
                catch { }
            }
            Controls.Add(lstDrives);

            chkRefresh.Text = "לבנות את האינדקס מחדש בכל הפעלה (בלי זה: רק ב-F5, או כמנהל אחרי יום)";
            chkRefresh.AutoSize = true;
            chkRefresh.Location = new Point(12, 120);
            chkRefresh.Checked = s.RefreshOnStart;
            Controls.Add(chkRefresh);

            // --- left: the list of saved searches ---
            L("", 12, 160);
            lstScopes.SetBounds(12, 186, 190, 270);
            lstScopes.IntegralHeight = false;
            Controls.Add(lstScopes);
            B(new Button(), "\u05D7\u05D3\u05E9", 12, 462, 92, delegate { NewScope(); });
            B(btnDel, "\u05DE\u05D7\u05E7", 110, 462, 92, delegate { DeleteScope(); });

            // --- right: the selected search's name and folders ---
            L("", 216, 160);
            txtName.SetBounds(216, 186, 432, 27);
            Controls.Add(txtName);
            L("", 216, 222);
            lstFolders.SetBounds(216, 248, 432, 166);
            lstFolders.IntegralHeight = false;
            lstFolders.RightToLeft = RightToLeft.No;
            lstFolders.HorizontalScrollbar = true;
            Controls.Add(lstFolders);
            B(btnBrowse, "\u05D4\u05D5\u05E1\u05E3 \u05EA\u05D9\u05D9\u05E7\u05D9\u05D9\u05D4\u2026", 216, 420, 140, delegate { Browse(); });
            B(btnRemove, "\u05D4\u05E1\u05E8 \u05EA\u05D9\u05D9\u05E7\u05D9\u05D9\u05D4", 362, 420, 120, delegate { RemoveFolder(); });
            txtPath.SetBounds(216, 464, 322, 27);
            txtPath.RightToLeft = RightToLeft.No;
            Controls.Add(txtPath);
            B(btnAddPath, "\u05D4\u05D5\u05E1\u05E3 \u05E0\u05EA\u05D9\u05D1", 544, 462, 104, delegate { AddPath(txtPath.Text); });

            // --- bottom: save (optionally forcing a re-index) or cancel ---
            B(new Button(), "\u05E9\u05DE\u05D5\u05E8 \u05D5\u05D1\u05E0\u05D4 \u05D0\u05D9\u05E0\u05D3\u05E7\u05E1 \u05DE\u05D7\u05D3\u05E9", 12, 522, 210, delegate { RebuildRequested = true; SaveAndClose(); });
            B(new Button(), "\u05E9\u05DE\u05D5\u05E8", 446, 522, 98, delegate { SaveAndClose(); });
            // Assigning CancelButton makes Escape click this button, and setting DialogResult
            // closes the dialog without touching settings.
            CancelButton = B(new Button(), "\u05D1\u05D9\u05D8\u05D5\u05DC", 550, 522, 98, delegate { DialogResult = DialogResult.Cancel; });

            foreach (Scope sc in scopes) lstScopes.Items.Add(sc.Name);
            lstScopes.SelectedIndexChanged += delegate { ShowScope(); };
            // List-box label follows the on-screen edit as you type.
            txtName.TextChanged += delegate
            {
                // Nothing happens when no scope is selected or while ShowScope is filling the box;
                // pipe characters in the name are replaced by spaces.
                Scope sc = Current();
                if (sc == null || loading) return;
                sc.Name = txtName.Text.Replace("|", " ");
                // If replacing the item raises SelectedIndexChanged, loading makes ShowScope
                // return instead of rewriting txtName while the user types.
                loading = true;
                // An empty name only shows a placeholder in the list, while sc.Name stays empty,
                // so SaveAndClose still rejects it.
                lstScopes.Items[lstScopes.SelectedIndex] = sc.Name.Length > 0 ? sc.Name : "(בלי שם)";
                loading = false;
            };
            txtPath.KeyDown += delegate(object o, KeyEventArgs e)
            {
                // Enter adds the typed path, and SuppressKeyPress keeps the key from reaching the
                // text box.
                if (e.KeyCode == Keys.Return) { AddPath(txtPath.Text); e.Handled = e.SuppressKeyPress = true; }
            };
            // With no scopes, no selection event fires, so ShowScope is called directly to clear
            // and disable the editor.
            if (scopes.Count > 0) lstScopes.SelectedIndex = 0; else ShowScope();
        }

        private Label L(string text, int x, int y) { Label l = new Label(); l.Text = text; l.AutoSize = true; l.Location = new Point(x, y); Controls.Add(l); return l; }
        /// <summary>
        /// Every button gets height 32 and its click handler, and is returned so CancelButton can
        /// be assigned from the call.
        /// </summary>
        private Button B(Button b, string text, int x, int y, int w, EventHandler click) { b.Text = text; b.SetBounds(x, y, w, 32); b.Click += click; Controls.Add(b); return b; }

        /// <summary>
        /// Returns null both for no selection (-1) and for an index beyond the working list.
        /// </summary>
        private Scope Current() { int i = lstScopes.SelectedIndex; return (i >= 0 && i < scopes.Count) ? scopes[i] : null; }

        private void ShowScope()
        {
            if (loading) return;
            Scope sc = Current();
            loading = true;
            // Setting txtName.Text raises TextChanged; loading makes that handler ignore it, so
            // the scope's name is not rewritten.
            txtName.Text = sc == null ? "" : sc.Name;
            lstFolders.Items.Clear();
            if (sc != null) foreach (string f in sc.Folders) lstFolders.Items.Add(f);
            loading = false;
            // name, folders list and all folder-buttons disabled together when nothing is selected
            txtName.Enabled = lstFolders.Enabled = txtPath.Enabled = btnDel.Enabled = btnBrowse.Enabled = btnRemove.Enabled = btnAddPath.Enabled = sc != null;
        }

        private void NewScope()
        {
            Scope sc = new Scope();
            sc.Name = "חיפוש חדש";
            scopes.Add(sc);
            lstScopes.Items.Add(sc.Name);
            // Selecting the new index raises SelectedIndexChanged, which runs ShowScope to load
            // the scope; focus and SelectAll then let typing replace the default name.
            lstScopes.SelectedIndex = scopes.Count - 1;
            txtName.Focus();
            txtName.SelectAll();
        }

        private void DeleteScope()
        {
            int i = lstScopes.SelectedIndex;
            if (i < 0) return;
            scopes.RemoveAt(i);
            lstScopes.Items.RemoveAt(i);
            // The selection stays at the same index, or moves to the last item if the last one was
            // deleted: deleting index 2 of 3 selects index 1.
            if (scopes.Count > 0) lstScopes.SelectedIndex = Math.Min(i, scopes.Count - 1);
            else ShowScope();
        }

        private void Browse()
        {
            using (FolderBrowserDialog d = new FolderBrowserDialog())
            {
                d.Description = "בחר תיקייה לחיפוש";
                d.ShowNewFolderButton = false;
                if (d.ShowDialog(this) == DialogResult.OK) AddPath(d.SelectedPath);
            }
        }

        private void AddPath(string p)
        {
            Scope sc = Current(); if (sc == null) return;
            // Outer spaces and quotes are stripped, so a pasted  "C:\Data\"  becomes C:\Data\.
            p = (p == null ? "" : p).Trim().Trim('"').Trim();
            if (p.Length == 0) return;
            // Longer paths lose trailing separators, so C:\Data\ becomes C:\Data, while a root
            // such as C:\ is 3 characters and keeps its backslash.
            if (p.Length > 3) p = p.TrimEnd('\\', '/');
            if (!Directory.Exists(p))
            {
                MessageBox.Show(this, "התיקייה לא קיימת:\n" + p, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                // Returning here skips the Clear below, so the bad path stays in txtPath for
                // correction.
                return;
            }
            // Dedup by exact path, case-insensitively.
            if (!sc.Folders.Exists(x => string.Equals(x, p, StringComparison.OrdinalIgnoreCase)))
            {
                // Folders and lstFolders are appended together, so RemoveFolder can use one index
                // for both.
                sc.Folders.Add(p);
                lstFolders.Items.Add(p);
            }
            // The box is cleared even when the path was a duplicate and nothing was added.
            txtPath.Clear();
        }

        private void RemoveFolder()
        {
            Scope sc = Current();
            // lstFolders was filled from sc.Folders in order, so its selected index addresses the
            // same folder.
            int i = lstFolders.SelectedIndex;
            if (sc == null || i < 0) return;
            sc.Folders.RemoveAt(i);
            lstFolders.Items.RemoveAt(i);
        }

        private void SaveAndClose()
        {
            // --- validate the whole working copy before touching live settings ---
            HashSet<string> seen = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
            foreach (Scope sc in scopes)
            {
                // Names are trimmed in place on the working copies, so saved names carry no outer
                // spaces.
                sc.Name = sc.Name.Trim();
                // The first rule to fail (empty name, repeated name, or no folders) stops the save
                // and leaves the dialog open; because seen ignores case, "Docs" and "docs" count
                // as a repeat.
                string problem =
                    sc.Name.Length == 0 ? "יש חיפוש שמור בלי שם." :
                    !seen.Add(sc.Name) ? "יש שני חיפושים שמורים באותו שם: " + sc.Name :
                    sc.Folders.Count == 0 ? "לחיפוש \"" + sc.Name + "\" אין אף תיקייה." :
                    null;
                if (problem != null) { MessageBox.Show(this, problem, Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation); return; }
            }
            List<string> drives = new List<string>();
            // Checked item i is read as driveLetters[i].
            for (int i = 0; i < driveLetters.Count; i++) if (lstDrives.GetItemChecked(i)) drives.Add(driveLetters[i]);
            if (drives.Count == 0)
            {
                MessageBox.Show(this, "צריך לסמן לפחות כונן אחד.", Text, MessageBoxButtons.OK, MessageBoxIcon.Exclamation);
                return;
            }
            // Checking every listed drive stores an empty list, the same form the constructor
            // treats as all drives.
            if (drives.Count == driveLetters.Count) drives.Clear(); // all of them = the default
            // The joined lists are compared in order, so "C:;D:" against "C:" marks a change and
            // requests a rebuild; RebuildRequested may already be true from the rebuild button.
            if (string.Join(";", drives.ToArray()) != string.Join(";", settings.Drives.ToArray())) RebuildRequested = true;
            settings.Drives = drives;
            settings.RefreshOnStart = chkRefresh.Checked;
            settings.Scopes.Clear();
            // The working copies themselves become the live scopes.
            settings.Scopes.AddRange(scopes);
            settings.Save();
            // Setting DialogResult closes the modal dialog with OK.
            DialogResult = DialogResult.OK;
        }
    }
}
