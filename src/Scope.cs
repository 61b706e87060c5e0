/*
 * Holds named search scopes and app settings, and stores them as key=value lines in a UTF-8 text
 * file under the user's local application data folder. Load builds a fresh Settings from the file
 * and skips unknown keys and lines it cannot split. Save writes the keys back in a fixed order:
 * drives, refresh, last, then one scope line per scope. Clone gives callers a separate Scope whose
 * folder list can be edited without touching the original's list.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;

namespace FastFind
{
    // one named scope: a set of distinct folder branches to search (no nesting-specific logic — a
    // scope folder and any of its subfolders are both simply "in scope")
    internal sealed class Scope
    {
        public string Name = "";
        public List<string> Folders = new List<string>();

        /// <summary>
        /// The copy gets its own list holding the same folder strings, so adding or removing
        /// folders on one scope leaves the other unchanged.
        /// </summary>
        public Scope Clone()
        {
            Scope s = new Scope();
            s.Name = Name;
            s.Folders.AddRange(Folders);
            return s;
        }
    }

    internal sealed class Settings
    {
        private static readonly string FilePath = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FastFind", "settings.txt");

        public List<string> Drives = new List<string>();
        public bool RefreshOnStart = false;
        public List<Scope> Scopes = new List<Scope>();
        public string Last = "";

        public static Settings Load()
        {
            Settings s = new Settings();
            try
            {
                if (!File.Exists(FilePath)) return s;      // first run (no settings file yet)
                string[] lines = File.ReadAllLines(FilePath, Encoding.UTF8);
                foreach (string line in lines)
                {
                    // Only the first '=' splits the line, so the value keeps any later '=';
                    // "last=a=b" yields Last "a=b". Lines with no '=' or with '=' at position 0
                    // are skipped.
                    int eq = line.IndexOf('=');
                    if (eq <= 0) continue;
                    string key = line.Substring(0, eq), val = line.Substring(eq + 1);
                    if (key == "drives")
                    {
                        // Empty pieces from ";;" or a trailing ';' are dropped.
                        foreach (string d in val.Split(';')) if (d.Length > 0) s.Drives.Add(d);
                    }
                    else if (key == "refresh")
                    {
                        // Any value other than exactly "1" reads as false.
                        s.RefreshOnStart = (val == "1");
                    }
                    else if (key == "last")
                    {
                        s.Last = val;
                    }
                    else if (key == "scope")
                    {
                        // scope=<name>|<folder1>|<folder2>|...
                        string[] parts = val.Split('|');
                        Scope sc = new Scope();
                        // Field 0 is the name and the rest are folders; empty folder fields are
                        // skipped. A scope with an empty name is discarded, and repeated names are
                        // kept as separate scopes.
                        sc.Name = parts[0];
                        for (int i = 1; i < parts.Length; i++)
                            if (parts[i].Length > 0) sc.Folders.Add(parts[i]);
                        if (sc.Name.Length > 0) s.Scopes.Add(sc);
                    }
                }
            }
            catch
            {
                // best-effort load: a corrupt or unreadable settings file must never block app startup
            }
            return s;
        }

        public void Save()
        {
            try
            {
                // Creating the folder first lets the very first save succeed.
                Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
                List<string> lines = new List<string>();
                lines.Add("drives=" + string.Join(";", Drives));
                lines.Add("refresh=" + (RefreshOnStart ? "1" : "0"));
                lines.Add("last=" + Last);
                // Each scope becomes one line: the name, then its folders, all separated by '|',
                // matching the split in Load.
                foreach (Scope sc in Scopes)
                {
                    // '|' reserved as the on-disk field separator
                    lines.Add("scope=" + sc.Name.Replace("|", " ") + "|" + string.Join("|", sc.Folders));
                }
                // The whole file is rewritten on each save.
                File.WriteAllLines(FilePath, lines.ToArray(), Encoding.UTF8);
            }
            catch
            {
                // best-effort save: a read-only/locked settings location shouldn't crash the app
            }
        }
    }
}
