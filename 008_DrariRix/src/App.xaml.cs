using System.Windows;
using DrariRix.Models;
using DrariRix.Views;

namespace DrariRix
{
    /// <summary>
    /// DrariRix.exe [/s] [/a] [/m] [/p launchpoint] [/promptaccept] [/hpsffixflag]: takes the switches into
    /// GlobalDataClass and opens the main window, whose Loading page runs the update check; a silent run (/s) keeps
    /// the window hidden.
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
                if (arg == "/a") { GlobalDataClass.OptionA = true; }
                if (arg == "/m") { GlobalDataClass.OptionM = true; }
                if (arg == "/p" && index + 1 < e.Args.Length) { GlobalDataClass.strLaunchPoint = e.Args[index + 1]; }
                if (arg == "/promptaccept") { GlobalDataClass.UserAlreadyAcceptedUpdatePrompt = true; }
                if (arg == "/hpsffixflag") { GlobalDataClass.GARRIRAFixFlag = true; }
            }
            MainWindow window = new MainWindow();
            if (!GlobalDataClass.OptionS) { window.Show(); }
        }
    }
}
