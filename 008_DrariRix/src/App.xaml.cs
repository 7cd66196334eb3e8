using System.Windows;
using DrariRix.Models;
using DrariRix.Views;

namespace DrariRix
{
    /// <summary>
    /// DrariRix.exe [/s] [/a] [/m] [/p launchpoint] [/promptaccept] [/hpsffixflag]: opens the main window, whose
    /// Loading page runs the update check (DrariRixLoading.LoadAppArguments takes the switches); a silent run (/s)
    /// keeps the window hidden.
    /// </summary>
    public partial class App : Application
    {
        protected override void OnStartup(StartupEventArgs e)
        {
            base.OnStartup(e);
            for (int index = 0; index < e.Args.Length; index++)
            {
                string arg = e.Args[index].ToLower();
                if (arg == "/s") { GlobalDataClass.OptionS = true; }
            }
            MainWindow window = new MainWindow();
            if (!GlobalDataClass.OptionS) { window.Show(); }
        }
    }
}
