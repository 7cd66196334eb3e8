using System.Windows;
using HardDriveCheck.Model;

namespace HardDriveCheck
{
    public partial class App : Application
    {
        /// <summary>
        /// Shares the diagnostics object and the stop flag through Properties before the main
        /// window opens; -w writes the debug log HDDLog.txt (closed at exit).
        /// </summary>
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            csHddDiags testDiag = new csHddDiags();
            foreach (string arg in e.Args)
            {
                if (arg.ToLower() == "-w")
                    testDiag.WRITE_DEBUG_FILES = true;
            }
            if (testDiag.WRITE_DEBUG_FILES)
                debugLog.createLog();

            Properties["HDDDiags"] = testDiag;
            Properties["stopped"] = false;
            new csSettings().setTranslationFiles();
        }
    }
}
