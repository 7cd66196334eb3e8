/*
 * Enforces a single running instance by exiting the process when SingleInstance reports another
 * task, then creates the TV tuner diagnostic.
 */
using System.Windows;

using IXVEVO.SupportFramework.UI.Utilities;
using IXVEVO.BasicDiags.Models;

namespace IXVEVO.BasicDiags
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            if (SingleInstance.isTaskRunning())
            {
                System.Environment.Exit(0);
            }

            TvTunerCheckDiag diagHelper = new TvTunerCheckDiag();
            // Stores the diagnostic in application-wide Properties under the key "diagObj".
            Properties["diagObj"] = diagHelper;
        }
    }
}
