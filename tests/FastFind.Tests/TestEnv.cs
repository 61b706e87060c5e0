using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Threading;
using System.Windows.Forms;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace FastFind.Tests
{
    /// <summary>Points LocalApplicationData at a temp folder, makes folders, and drives forms.</summary>
    static class TestEnv
    {
        public static readonly string Root = Path.Combine(Path.GetTempPath(), "fastfind-tests-" + Guid.NewGuid().ToString("N"));
        public static readonly string Cache;

        static TestEnv()
        {
            Directory.CreateDirectory(Root);
            Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"));
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"));
            Cache = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "FastFind", "index.bin");
        }

        /// <summary>A new folder holding the given files; a name ending in / is a folder.</summary>
        public static string Tree(params string[] entries)
        {
            string dir = Path.Combine(Root, Guid.NewGuid().ToString("N").Substring(0, 8));
            Directory.CreateDirectory(dir);
            foreach (var e in entries)
            {
                string p = Path.Combine(dir, e);
                if (e.EndsWith("/")) Directory.CreateDirectory(p);
                else { Directory.CreateDirectory(Path.GetDirectoryName(p)); File.WriteAllText(p, e); }
            }
            return dir;
        }

        public static T Get<T>(object o, string field) =>
            (T)o.GetType().GetField(field, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(o);

        public static object Call(object o, string method, params object[] args) =>
            o.GetType().GetMethod(method, BindingFlags.NonPublic | BindingFlags.Instance).Invoke(o, args);

        /// <summary>Runs the message loop until the condition holds.</summary>
        public static void Until(Func<bool> done, int ms = 20000)
        {
            var sw = Stopwatch.StartNew();
            while (!done())
            {
                if (sw.ElapsedMilliseconds > ms) throw new TimeoutException();
                Application.DoEvents();
                Thread.Sleep(10);
            }
        }

        /// <summary>Runs act, closing the message box it shows; returns that box's text or null.</summary>
        public static string MessageOf(Action act)
        {
            string text = null;
            var t = new System.Windows.Forms.Timer { Interval = 100 };
            t.Tick += delegate
            {
                foreach (Form f in Application.OpenForms)
                    if (f.GetType().Name == "MessageBoxForm") { text = Get<string>(f, "msgbox_text") ?? f.Text; f.Close(); return; }
            };
            t.Start();
            try { act(); } finally { t.Stop(); t.Dispose(); }
            return text;
        }

        public static void UseFormsContext() =>
            SynchronizationContext.SetSynchronizationContext(new WindowsFormsSynchronizationContext());
    }
}
