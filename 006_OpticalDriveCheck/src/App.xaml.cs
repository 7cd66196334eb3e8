/*
 * Prepares shared application state at startup and exits early on failure or when another instance
 * is running. Application_Startup stores settings, a fresh diagnostics object and several flags in
 * Application.Current.Properties, where view models later fetch them by key, so these keys must be
 * written before any window or view model reads them. It then turns command-line switches into
 * debug and simulation flags on the diagnostics object and records a "debug" mode flag. Only after
 * all flags are in place does it run the autoplay and temp-file setup.
 */
using System;
using System.Linq;
using System.Windows;
using System.Diagnostics;
using IXVEVO.SupportFramework.UI;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.Utilities;
using OpticalDriveCheck.ViewModel;
using OpticalDriveCheck.Resource;
using OpticalDriveCheck.Model;
using IXVEVO.SupportFramework.Logging;


namespace OpticalDriveCheck
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public partial class App : Application
    {

        /// <summary>
        /// Created first in Application_Startup so the catch block can always log; static so other
        /// classes can reach it through App.
        /// </summary>
        internal static DebugLogger logger;

        /// <summary>
        /// Stored under the "csSettings" key, and view models read it back from there.
        /// </summary>
        private Model.csSettings HCSettings = new Model.csSettings();

        private DateTime sessionStartTime;

        /// <summary>
        /// Name of the simulation input; it is set only when an s switch is given and stays null
        /// otherwise.
        /// </summary>
        internal static string simulateFile;

        #region Form Handling
        private void Application_Startup(object sender, StartupEventArgs e)
        {
            logger = new DebugLogger();
            try
            {
                logger.LogMessage("Starting Optical Drive Check App");

                // These defaults are stored before the single-instance check, so the keys exist
                // for any reader from the start.
                Application.Current.Properties["inSettings"] = false;
                Application.Current.Properties["testRunning"] = false;
                Application.Current.Properties["unknown"] = false;
                Application.Current.Properties["csSettings"] = HCSettings;
                Model.csODDDiags testDiags = new csODDDiags();
                testDiags.bTestHasRun = false;
                Application.Current.Properties["ODDDiags"] = testDiags;

                // Do not start a second application - just close this one
                if (SingleInstance.isTaskRunning() == true)
                {
                    // Exit code 0 ends the process without opening a window, and the state stored
                    // above goes with it.
                    Environment.Exit(0);
                }

                sessionStartTime = System.DateTime.Now;

                // Validate any command line arguments.
                Model.csODDDiags newDiag = (Model.csODDDiags)Application.Current.Properties["ODDDiags"];
                if (e.Args != null)
                {
                    if (e.Args.Length > 0)
                    {
                        // Contains compares whole arguments exactly, so only these four spellings
                        // match; "-No", for example, is ignored.
                        if (e.Args.Contains("-no") ||
                            e.Args.Contains("-NO") ||
                            e.Args.Contains("/no") ||
                            e.Args.Contains("/NO"))
                        {
                            //no drives found message
                            newDiag.DISPLAY_DEBUG_CONTENT = "DEBUGSimulateNoODD";
                            logger.LogMessage("Testing no drive case...");
                        }

                        if (e.Args.Contains("-w") ||
                            e.Args.Contains("-W") ||
                            e.Args.Contains("/w") ||
                            e.Args.Contains("/W"))
                        {
                            newDiag.WRITE_DEBUG_FILES = true;
                            logger.LogMessage("Writing debug files to programdata");
                        }
                        else
                        {
                            // When arguments exist but lack this switch, the flag is written false
                            // explicitly. With an empty argument array neither debug flag is
                            // assigned here, and each keeps its default.
                            newDiag.WRITE_DEBUG_FILES = false;
                        }

                        if (e.Args.Contains("-s") ||
                            e.Args.Contains("-S") ||
                            e.Args.Contains("/s") ||
                            e.Args.Contains("/S"))
                        {
                            newDiag.TEST_DEBUG_FILES = true;
                            logger.LogMessage("Simulating from file in Resources");

                            // Every argument longer than two characters overwrites simulateFile,
                            // so the last one wins: with "-s a.txt b.txt" the file is "b.txt".
                            // Two-character switches such as "-s" or "/w" are skipped.
                            for (int i = 0; i < e.Args.Length; i++)
                            {
                                if (e.Args[i].Length > 2)
                                    simulateFile = e.Args[i];        
                            }

                            // Without such an argument, the fixed resource file name is used.
                            if (simulateFile == null)
                                simulateFile = "HPODD_Simulation.txt";
                        }
                        else
                        {
                            newDiag.TEST_DEBUG_FILES = false;
                        }
                    }
                }
                else
                {
                    newDiag.WRITE_DEBUG_FILES = false;
                    newDiag.TEST_DEBUG_FILES = false;
                }

                // Check for debug mode for testers (this mode will save more cmd log files and screenshots)
                string[] commandLineArgs = System.Environment.GetCommandLineArgs();
                int nLength;
                bool debugMode = false;
                // Written false first so the key exists even when no debug argument is found.
                Application.Current.Properties["DebugMode"] = debugMode;
                nLength = commandLineArgs.GetLength(0);
                if (nLength > 1)
                {
                    for (int index = 1; index < nLength; index++)
                    {
                        // ToLower lets "DEBUG" or "Debug" match, and the loop stops at the first
                        // hit.
                        if (commandLineArgs[index].ToLower() == "debug")       // The string comparison is case-insensitive
                        {
                            debugMode = true;
                            Application.Current.Properties["DebugMode"] = debugMode;
                            break;
                        }
                    }
                }

                // Called last, once every diagnostics flag above has been set.
                Model.csODDDiags.GetAutoplayConfiguration();
                newDiag.CreateTempFiles();
            }
            catch (Exception ex)
            {
                // Any exception anywhere in startup is logged and ends the process with code 1 and
                // no window.
                logger.LogMessage("Failure in startup. " + ex);
                Environment.Exit(1);
            }

        }
        #endregion


        /// <summary>
        /// Returns true when more than one process with this name is running, counting this one; a
        /// single match means no other instance.
        /// </summary>
        private static bool isTaskRunning()
        {
            Process[] runningProcess = Process.GetProcessesByName("HPODDCheck");
            if (runningProcess != null && runningProcess.Length > 1)
            {
                return true;
            }
            return false;

        }
    }

}
