/*
 * Stops the process at startup when SingleInstance reports another copy running; otherwise it
 * creates the system board diagnostic and stores it under "diagObj" in the application properties
 * for later lookup.
 */
using System;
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
        #region Events
        void Application_Startup(object sender, StartupEventArgs e)
        {
            if (SingleInstance.isTaskRunning() == true)
            {
                Environment.Exit(0);
            }

            // Handles the current diagnostic object
            SystemBoardCheckDiag sbCheckDiagObj = new SystemBoardCheckDiag();
            this.Properties["diagObj"] = sbCheckDiagObj;
        }
        #endregion
    }
}
