/*
 * Keeps app-wide state in three static helpers: logon startup through Task Scheduler, a persisted
 * light or dark theme, and a tray icon for the main window. Startup drives schtasks.exe and takes
 * its exit code as the result. Theme and Tray act on Application.Current, so Init must run after
 * the WPF application exists.
 */
using System.Diagnostics;
using System.IO;
using System.Security;
using System.Security.Principal;
using System.Text;
using System.Windows;

namespace FastFind;

internal static class Startup
{
    const string Task = "FastFind";

    /// <summary>
    /// Exit code 0 from /Query means the task exists; any failure reads as disabled.
    /// </summary>
    public static bool Enabled => Schtasks("/Query /TN " + Task) == 0;

    public static void Set(bool on)
    {
        if (!on)
        {
            Schtasks("/Delete /TN " + Task + " /F");
            return;
        }

        // The account name and the process path are XML-escaped so characters such as & or <
        // cannot break the task document.
        string user = SecurityElement.Escape(WindowsIdentity.GetCurrent().Name);
        // Runs this executable with --tray at the user's logon, at the highest level the account
        // allows; IgnoreNew drops a second start while one runs, and PT0S removes the time limit.
        string xml =
$"""
<?xml version="1.0" encoding="UTF-16"?>
<Task version="1.2" xmlns="http://schemas.microsoft.com/windows/2004/02/mit/task">
  <Triggers><LogonTrigger><Enabled>true</Enabled><UserId>{user}</UserId></LogonTrigger></Triggers>
  <Principals><Principal id="Author"><UserId>{user}</UserId><LogonType>InteractiveToken</LogonType><RunLevel>HighestAvailable</RunLevel></Principal></Principals>
  <Settings>
    <MultipleInstancesPolicy>IgnoreNew</MultipleInstancesPolicy>
    <DisallowStartIfOnBatteries>false</DisallowStartIfOnBatteries>
    <StopIfGoingOnBatteries>false</StopIfGoingOnBatteries>
    <ExecutionTimeLimit>PT0S</ExecutionTimeLimit>
    <Enabled>true</Enabled>
  </Settings>
  <Actions Context="Author"><Exec><Command>{SecurityElement.Escape(Environment.ProcessPath)}</Command><Arguments>--tray</Arguments></Exec></Actions>
</Task>
""";
        // /Create reads the definition from a file, so it goes to a temp path that the finally
        // block deletes, ignoring delete errors.
        string path = Path.Combine(Path.GetTempPath(), "fastfind-task.xml");
        try
        {
            File.WriteAllText(path, xml, Encoding.Unicode);
            // /F overwrites an existing task, so repeated Set(true) calls just rewrite it; a
            // nonzero exit surfaces as an exception.
            if (Schtasks($"/Create /TN {Task} /XML \"{path}\" /F") != 0)
                throw new InvalidOperationException("예약 작업을 만들지 못했습니다.");
        }
        finally { try { File.Delete(path); } catch { } }
    }

    static int Schtasks(string args)
    {
        var psi = new ProcessStartInfo("schtasks.exe", args)
        { CreateNoWindow = true, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
        using var p = Process.Start(psi)!;
        // Both streams are drained before WaitForExit so the child does not stall on a full
        // redirected pipe; the text is discarded.
        p.StandardOutput.ReadToEnd(); p.StandardError.ReadToEnd();
        p.WaitForExit();
        return p.ExitCode;
    }
}

internal static class Theme
{
    public static bool Dark { get; private set; }

    static readonly string File = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "FastFind", "settings.json");

    static readonly Dictionary<string, (string Light, string Dark)> Palette = new()
    {
        ["App"] = ("#F5F7FB", "#0B1220"),
        ["Panel"] = ("#FFFFFF", "#111827"),
        ["Alt"] = ("#F3F6FC", "#162033"),
        ["Hover"] = ("#EAF1FE", "#1E293B"),
        ["Line"] = ("#E2E8F0", "#263244"),
        ["Text"] = ("#0F172A", "#E5E7EB"),
        ["Sub"] = ("#64748B", "#94A3B8"),
        ["Head"] = ("#475569", "#CBD5E1"),
        ["Grip"] = ("#CBD5E1", "#475569"),
        ["Accent"] = ("#2563EB", "#60A5FA"),
        ["AccentSoft"] = ("#DBEAFE", "#1E3A5F"),
    };

    public static void Init()
    {
        // A missing or unreadable file leaves light mode; Apply runs either way, so the palette
        // brushes are set on every start.
        try { Dark = System.Text.Json.JsonSerializer.Deserialize<Settings>(System.IO.File.ReadAllText(File))?.Dark ?? false; } catch { }
        Apply();
    }

    // WPF 기본 Window 템플릿에는 창 바탕을 칠하는 배경이 따로 없어서, 시스템 ThemeMode를 바꿔야 제목표시줄과 창 바탕이 함께 바뀐다.
    public static System.Windows.ThemeMode Mode => Dark ? System.Windows.ThemeMode.Dark : System.Windows.ThemeMode.None;

    public static void Set(bool dark)
    {
        Dark = dark;
        try
        {
            Directory.CreateDirectory(Path.GetDirectoryName(File)!);
            // Save failures are swallowed, so the choice then lasts only for this run.
            System.IO.File.WriteAllText(File, System.Text.Json.JsonSerializer.Serialize(new Settings(dark)));
        }
        catch { }
        Apply();
    }

    static void Apply()
    {
        var app = System.Windows.Application.Current;
        // Each palette key becomes an application resource brush in the current mode's color,
        // replacing the previous brush.
        foreach (var (key, c) in Palette)
            app.Resources[key] = new System.Windows.Media.SolidColorBrush((System.Windows.Media.Color)System.Windows.Media.ColorConverter.ConvertFromString(Dark ? c.Dark : c.Light));
        app.ThemeMode = Mode;
        // Windows already open get the mode too; windows created later are not touched here.
        foreach (System.Windows.Window w in app.Windows) w.ThemeMode = Mode;
    }

    record Settings(bool Dark);
}

// WPF에는 시스템 트레이가 없어서 Windows Forms의 NotifyIcon을 쓴다.
internal static class Tray
{
    static System.Windows.Forms.NotifyIcon? icon;
    static Window? main;
    public static bool Quitting;
    public static bool Active => icon != null;

    public static void Init(Window w)
    {
        main = w;
        var menu = new System.Windows.Forms.ContextMenuStrip();
        menu.Items.Add("Open FastFind", null, (_, _) => Show());
        menu.Items.Add("Exit", null, (_, _) => Quit());
        icon = new System.Windows.Forms.NotifyIcon
        {
            Icon = System.Drawing.Icon.ExtractAssociatedIcon(Environment.ProcessPath!),
            Text = "FastFind",
            Visible = true,
            ContextMenuStrip = menu,
        };
        icon.MouseClick += (_, e) => { if (e.Button == System.Windows.Forms.MouseButtons.Left) Show(); };
        // SessionEnding sets Quitting, as Quit does, when Windows logs off or shuts down.
        System.Windows.Application.Current.SessionEnding += (_, _) => Quitting = true;
    }

    public static void Show()
    {
        if (main == null) return;
        main.Show();
        // Show alone does not restore a minimized window, so the state is reset before activating.
        if (main.WindowState == WindowState.Minimized) main.WindowState = WindowState.Normal;
        main.Activate();
    }

    public static void Quit()
    {
        Quitting = true;
        // The icon is hidden and disposed before Shutdown so it does not linger in the
        // notification area; Active becomes false.
        if (icon != null) { icon.Visible = false; icon.Dispose(); icon = null; }
        System.Windows.Application.Current.Shutdown();
    }
}
