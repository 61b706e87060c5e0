using System.Windows;

namespace FastFind;

/// <summary>
/// The WPF program's start: the theme first, then the main window, which stays in the tray when
/// started by the logon task with --tray. The program lives until Tray.Quit.
/// </summary>
public class App : Application
{
    [STAThread]
    static void Main(string[] args)
    {
        var app = new App { ShutdownMode = ShutdownMode.OnExplicitShutdown };
        Theme.Init();
        var main = new MainWindow();
        if (!args.Contains("--tray")) main.Show();
        app.Run();
    }
}
