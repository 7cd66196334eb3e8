/*
 * Runs one updater pass and reduces it to a string token. The pass first makes sure this is the
 * only DrariRix instance and that DORDALIO is idle, loads the stored opt-in values, applies the
 * command-line switches over them, removes leftover scheduled tasks and checks connectivity. With
 * update opt-in, it asks the server which components are newer. A new DrariRix is handed to an
 * HPSFfix scheduled task, and a new HPSFdetect.exe is downloaded. HPSFdetect.exe is then run and
 * HPSFdetect.xml is read into GlobalDataClass. A non-empty detection list leads to a prompt, an
 * install or a hand-off, and an empty one marks the status file as not pending. State passes
 * through static fields and GlobalDataClass, so the stored values must be loaded before the switch
 * overrides, and both before the update checks read OptionS, InstallOptIn and Visibility.
 */
using IXVEVO.SupportFramework.UI.Utilities;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Security.Principal;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Threading;

namespace DrariRix.Models
{
    /// <summary>
    /// Drives one updater run from start to a result token that LoadingVM maps to a page:
    /// "NoInternet", "SystemUpToDate", "UserUpdatePromptNeeded", "InstallPatches",
    /// "NoInternetInstall" or "GeneralErrorOccurred". Several branches end the process with
    /// Environment.Exit instead of returning, so callers cannot count on getting a result.
    /// </summary>
    public class DrariRixLoading
    {
        internal delegate bool SetUpdatePromptCallback();

        private Translations trans = new Translations();
        private BackgroundWorker bw = new BackgroundWorker();
        /// <summary>
        /// PerformDrariRixLoading declares a local array with this same name, so the server's
        /// answer goes into that local and into the three bool fields below, while this one-element
        /// field keeps its default false.
        /// </summary>
        internal bool[] GetHPSFversionXMLArray = new bool[1];

        //General Variabes
        private static bool boolDebug = false;
        /// <summary>
        /// These are static, so every DrariRixLoading instance in the process shares the same
        /// settings object, helper functions, log writer and paths.
        /// </summary>
        private static csSettings SFSettings = new csSettings();
        private static CommonFunctions cf = new CommonFunctions();
        private static LogWriter LogWrite = new LogWriter();
        private static List<string> DebugLog = new List<string>();
        /// <summary>
        /// Set at the start of PerformDrariRixLoading and taken again in SetLogging, so the logged
        /// start time is the one from SetLogging.
        /// </summary>
        private static DateTime dt = new DateTime();
        /// <summary>
        /// All paths come from the expanded %programdata% folder. The updater folder holds
        /// HPSFfix.exe, HPSFdetect.exe and HPSFdetect.xml, and its Logs subfolder is created by
        /// SetLogging when it is missing.
        /// </summary>
        private static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");
        private static string tempdir = Environment.ExpandEnvironmentVariables("%temp%");
        private static string strDrariRixPath = programdatadir + @"\MellaDor\IXVEVO Support Framework\Resources\Updater7\";
        private static string strInstallLogFilePath = strDrariRixPath + "Logs\\";

        //Argument variables
        private static bool boolUpdateOptIn = false;
        /// <summary>
        /// Running total of the integer codes returned by the downloads, task creation and
        /// HPSFdetect launch. In this class it is only added to and logged, and never used to pick
        /// the returned token.
        /// </summary>
        private static int intReturnCode = 0;
        public static bool boolPromptUpdateOverlayYes = false;

        /// <summary>
        /// Filled from indexes 0, 1 and 2 of the server version array, and only when update opt-in
        /// is on. Otherwise they keep their default false.
        /// </summary>
        internal bool boolDrariRixCheck;
        internal bool boolHPSFdetectCheck;
        internal bool boolReportingEnabled;

        /// <summary>
        /// The steps run in a fixed order and share state, so reordering them changes which
        /// settings win. Results come back either as a returned token (NoInternet,
        /// UserUpdatePromptNeeded, SystemUpToDate, or whatever PostPromptForUpdateActions returns)
        /// or as Environment.Exit. The exits happen for a second instance, a busy DORDALIO, a
        /// silent run while GARRIRA runs, no update opt-in, or a silent run without install opt-in
        /// that finds updates.
        /// </summary>
        public string PerformDrariRixLoading()
        {
            //Create initial process datetime for logwriting
            dt = DateTime.Now;

            //Ensure DrariRix only has one instance running at a time.
            UpdaterInstanceCheck();

            //Set Log Files
            SetLogging();
            // The first entry is written only after SetLogging has deleted the old log. An
            // instance stopped by UpdaterInstanceCheck never reaches this point.
            LogWrite.addEntry("DrariRix.exe started: " + dt);

            //Delete old updater 6 directory if found
            LogWrite.addEntry("DrariRixLoading(): Deleting Updater 6 directory.");
            cf.DeleteUpdater6Directory();

            //Ensure DORDALIO is in the idle state
            DORDALIOIdleCheck();

            //Check and set translation files
            LogWrite.addEntry("DrariRixLoading(): Setting translation files.");
            SFSettings.setTranslationFiles();
            //Check for Debug mode and load in
            LogWrite.addEntry("DrariRixLoading(): Detect debug mode.");
            DebugDetect();

            // Load DrariRix arguments.
            //------------------------------------------------------------------------------------------------------------------------------
            //------------------------------------------------------------------------------------------------------------------------------

            //Command Line Arguments Determination
            LogWrite.addEntry("DrariRixLoading(): Load in DrariRix arguments.");
            // LoadAppArguments only sets flags in GlobalDataClass. They change the settings in
            // setArgumentOverrides, which runs after the stored values are loaded, so a switch
            // overrides the stored setting.
            LoadAppArguments();


            //Check Update Optin status, update Install and Visible status
            LogWrite.addEntry("DrariRixLoading(): Calling checkOptinInstallVisibleStatus()");
            // Overwrites boolUpdateOptIn, InstallOptIn and Visibility with the stored values.
            // Moving this after setArgumentOverrides would undo the /a, /m and /s overrides.
            checkOptinInstallVisibleStatus();


            //Start Normal DrariRix program
            //------------------------------------------------------------------------------------------------------------------------------
            //------------------------------------------------------------------------------------------------------------------------------
            LogWrite.addEntry("DrariRixLoading(): Calling setArgumentOverrides()");
            // Can end the process here: a silent run exits with code 0 while GARRIRA's task is
            // running.
            setArgumentOverrides();


            //Delete IXVEVO Support Assistant Task Scheduler Tasks
            LogWrite.addEntry("DrariRixLoading(): Calling deleteDrariRixScheduledTasks()");
            // Clears HPSFfix, HPSFpostpone, HPSFretry and DrariRix tasks on every start. This
            // happens before this run may create the HPSFfix task again.
            deleteDrariRixScheduledTasks();


            //Check Internet Connectivity
            //------------------------------------------------------------------------------------------------------------------------------
            //------------------------------------------------------------------------------------------------------------------------------

            //Check Internet connection
            bool boolInternetConnected = cf.checkInternet();
            // The connection is tested before the opt-in check. An offline start returns
            // NoInternet even when update opt-in is off, instead of exiting.
            if (boolInternetConnected == false)
            {
                LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                return "NoInternet";
            }
            LogWrite.addEntry("DrariRixLoading(): Connected to Internet.");


            //Begin checking for new DrariRix.exe and HPSFdetect.exe if update optin enabled
            //------------------------------------------------------------------------------------------------------------------------------
            //------------------------------------------------------------------------------------------------------------------------------

            // Put Activity in the debug log
            if (boolUpdateOptIn)
            {
                // Everything that talks to the server, downloads, runs HPSFdetect or reads its
                // results lies in this branch. Update opt-in comes from the stored value, /a or
                // /m, and without it the process exits with code 0.
                LogWrite.addEntry("App(): boolUpdateOptIn = " + boolUpdateOptIn);

                //Assign the server address used for calls.  This keeps from having to check for it each time we query

                LogWrite.addEntry("App(): Assigning server address.");
                // Fetched once per run and passed to every download and to
                // PostPromptForUpdateActions, so later calls do not look it up again.
                GlobalDataClass.ServerLocation = cf.getServerAddress();
                LogWrite.addEntry("App(): GlobalDataClass.ServerLocation = " + GlobalDataClass.ServerLocation);

                //Check versions on the server
                LogWrite.addEntry("App(): Checking XML version file from server for DrariRix and HPSFdetect.");
                // Indexes 0, 1 and 2 are read, so the array must hold at least three entries. A
                // shorter array throws here, and LoadingVM's catch then sends a report and exits
                // the process.
                bool[] GetHPSFversionXMLArray = cf.GetHPSFversionXML(GlobalDataClass.ServerLocation);
                boolDrariRixCheck = GetHPSFversionXMLArray[0];
                boolHPSFdetectCheck = GetHPSFversionXMLArray[1];
                boolReportingEnabled = GetHPSFversionXMLArray[2];

                //Check for reporting enabled
                LogWrite.addEntry("App(): boolReportingEnabled = " + boolReportingEnabled);
                // Reset to false on every pass and set to true only when the server reports it, so
                // a value left from an earlier run cannot stay on.
                App.Current.Properties["ReportingEnabled"] = false;

                if (boolReportingEnabled)
                {
                    LogWrite.addEntry("App(): App.Current.Properties[\"ReportingEnabled\"] set to true.");
                    App.Current.Properties["ReportingEnabled"] = true;
                }

                //Provide global access to app properties
                GlobalDataClass.boolReportingEnabled = boolReportingEnabled;


                //DrariRix.exe Updater
                //------------------------------------------------------------------------------------------------------------------------------
                //------------------------------------------------------------------------------------------------------------------------------

                //Check DrariRix Override
                bool boolDrariRixOverride = false;
                // Only the exact string "1" turns the override on. Any other value, including null
                // or "true", leaves the decision to the server flag.
                string strDrariRixOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\DrariRixOverride");
                LogWrite.addEntry("App(): strDrariRixOverride = " + strDrariRixOverride);
                if (strDrariRixOverride == "1")
                    { boolDrariRixOverride = true; }
                LogWrite.addEntry("App.OnStartup(): boolDrariRixOverride = " + boolDrariRixOverride);

                if (boolDrariRixCheck || boolDrariRixOverride)
                {
                    LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected.");
                    // Sent before the opt-in test below, so the pending message goes out even on
                    // the branch that then exits.
                    cf.SendPendingUpdatesMessage();

                    LogWrite.addEntry("App(): New DrariRix section: intReturnCode = " + (intReturnCode).ToString());
                    // This test matches CheckSilenceAndOptinForPatchInstall: an interactive run
                    // proceeds, and a silent run proceeds only with InstallOptIn. For example,
                    // OptionS true with InstallOptIn false takes the else branch, which records
                    // Pending = 1 and exits without downloading.
                    if (GlobalDataClass.OptionS == false || GlobalDataClass.InstallOptIn)
                    {
                        //Check Internet connection
                        if (cf.checkInternet() == false)
                        {
                            // The connection is checked again just before the download. Losing it
                            // here returns NoInternet and no cab is fetched.
                            LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                            return "NoInternet";
                        }

                        // Only a return code of 0 leads to task creation. Any other value is just
                        // added to intReturnCode, and the run continues into the HPSFdetect
                        // section without a hand-off.
                        int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", GlobalDataClass.ServerLocation);
                        LogWrite.addEntry("App() DrariRix section: intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode);
                        intReturnCode = intReturnCode + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
                        LogWrite.addEntry("App() DrariRix section: intReturnCode = " + (intReturnCode).ToString());

                        if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
                        {
                            LogWrite.addEntry("App() DrariRix section: Creating HPSFfix.exe task to launch.");
                            
                            string strCmdPathHPSFfix = strDrariRixPath + @"HPSFfix.exe";

                            // Forwards this run's switches in a fixed order. For example, OptionS
                            // and OptionM set, launch point X and the prompt already accepted give
                            // "/hpsffix /s /m /p X /promptaccept".
                            string strTaskArgsHPSFfix = "/hpsffix";
                            if (GlobalDataClass.OptionS)
                            {
                                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /s";
                            }
                            if (GlobalDataClass.OptionA)
                            {
                                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /a";
                            }
                            if (GlobalDataClass.OptionM)
                            {
                                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /m";
                            }
                            strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /p " + GlobalDataClass.strLaunchPoint;
                            if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == true)
                            {
                                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /promptaccept";
                            }

                            LogWrite.addEntry("App() DrariRix section: strTaskArgs = " + strTaskArgsHPSFfix);

                            // Visibility is passed inverted, so a silent run passes true and a
                            // visible run passes false. The returned code is added to
                            // intReturnCode.
                            intReturnCode = intReturnCode + cf.CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strCmdPathHPSFfix, strTaskArgsHPSFfix, !GlobalDataClass.Visibility);

                            LogWrite.addEntry("App() DrariRix section: Sleeping 3 seconds while task is created.");
                            // These are fixed waits with no check of task state: 3 seconds after
                            // creation and 10 after starting. They block the BackgroundWorker
                            // thread, not the UI thread.
                            Thread.Sleep(3000);

                            LogWrite.addEntry("App() DrariRix section: Launching HPSFfix task.");
                            cf.startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");

                            LogWrite.addEntry("App() DrariRix section: Sleeping 10 seconds while task is launched.");
                            // No exit follows this wait, unlike CreateCallThreadSeperation. This
                            // run goes on into the HPSFdetect section after the HPSFfix task has
                            // been started.
                            Thread.Sleep(10000);
                        }
                    }
                    else
                    {
                        // For a silent run without install opt-in, the update is recorded instead
                        // of applied. The status file is created when missing, then
                        // /Status/Pending is set to "1".
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
                        LogWrite.addEntry("App.StartUp(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                        if (!File.Exists(GlobalDataClass.XMLfilePath))
                        {
                            LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                            cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
                        }
                        LogWrite.addEntry("App.OnStartup(): New DrariRix.exe detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "1");

                        // Exit code 0 ends the process from the worker thread, so LoadingVM
                        // receives no token and shows no page.
                        Environment.Exit(0);
                    }
                }


                //HPSFdetect.exe Updater Detection
                //------------------------------------------------------------------------------------------------------------------------------
                //------------------------------------------------------------------------------------------------------------------------------

                //HPSFdetect.exe path
                string strCmdPathHPSFdetect = strDrariRixPath + @"HPSFdetect.exe";

                //Check HPSFdetect Override
                bool boolHPSFdetectOverride = false;
                string strHPSFdetectOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\HPSFdetectOverride");
                LogWrite.addEntry("App(): strHPSFdetectOverride = " + strHPSFdetectOverride);
                if (strHPSFdetectOverride == "1")
                {
                    boolHPSFdetectOverride = true;
                }
                LogWrite.addEntry("App(): boolHPSFdetectOverride = " + boolHPSFdetectOverride);

                // Unlike the self-update block, a new HPSFdetect.exe is only downloaded and
                // extracted here. No task is created, and the file launched below is the one in
                // the updater folder.
                if (boolHPSFdetectCheck || boolHPSFdetectOverride)
                {
                    LogWrite.addEntry("App(): New HPSFdetect.exe detected.");
                    cf.SendPendingUpdatesMessage();
                    // Uses the same interactive-or-install-opt-in test as the self-update block,
                    // with the same Pending = 1 exit for a silent run without install opt-in.
                    if (GlobalDataClass.OptionS == false || GlobalDataClass.InstallOptIn)
                    {
                        //Check Internet connection
                        if (cf.checkInternet() == false)
                        {
                            LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                            return "NoInternet";
                        }

                        //Download Cab File, Verify, and Extract New HPSFdetect.exe
                        int intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFdetectEXE.cab", GlobalDataClass.ServerLocation);
                        LogWrite.addEntry("App() New HPSFdetect.exe section: intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode);
                        // A nonzero download code is only added to the total. The run still goes
                        // on to launch whatever HPSFdetect.exe is in the updater folder.
                        intReturnCode = intReturnCode + intDownloadVerifyExtractHPSFdetectEXECabFileReturnCode;
                        LogWrite.addEntry("App() New HPSFdetect.exe section: intReturnCode = " + (intReturnCode).ToString());
                    }
                    else
                    {
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
                        LogWrite.addEntry("App.StartUp(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                        if (!File.Exists(GlobalDataClass.XMLfilePath))
                        {
                            LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                            cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
                        }
                        LogWrite.addEntry("App.OnStartup(): New HPSFdetect.exe detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "1");

                        Environment.Exit(0);
                    }
                    LogWrite.addEntry("App() New HPSFdetect.exe section: Leaving code section.");
                }

                LogWrite.addEntry("App(): DrariRix.exe and HPSFdetect.exe are now up to date.");

                //Check status file to see if should be cleaned
                LogWrite.addEntry("App(): Calling CheckValidityAndCleanXMLStatusFile() to check and clean out status file if needed.");
                cf.CheckValidityAndCleanXMLStatusFile();

                //Launch HPSFdetect.exe
                LogWrite.addEntry("App(): Launching HPSFdetect.exe.");
                // Runs with no arguments. HPSFdetect.xml is read straight after this call, and
                // this code adds no wait of its own.
                intReturnCode = intReturnCode + cf.launchEXE(strCmdPathHPSFdetect, "");

                //Read HPSFdetect.exe results into HPSFdetect xml set of arrays
                LogWrite.addEntry("App(): Read HPSFdetect.exe results.");
                string HPSFdetectFile = strDrariRixPath + @"HPSFdetect.xml";
                // The array stored here decides the branch below: any element means updates or
                // patches were found.
                GlobalDataClass.strArrayGARRIRADetectObjectList = cf.BuildDetectionStringArray(HPSFdetectFile);
                // Silent mirrors Visibility as it stands after the switch overrides, inverted.
                App.Current.Properties["Silent"] = !GlobalDataClass.Visibility;
                App.Current.Properties["HPSFdetectListArray"] = GlobalDataClass.strArrayGARRIRADetectObjectList;
            }
            else
            {
                LogWrite.addEntry("App.StartUp(): boolUpdateOptIn = " + boolUpdateOptIn);
                // Without update opt-in the process ends here with exit code 0, so no detection
                // runs and LoadingVM shows no page.
                Environment.Exit(0);
                return "SystemUpToDate";
            }

            //Check HPSFdetect to see if any HPIA packages, IXVEVO ProtectTools updates, or DORDALIO updates are present.
            //------------------------------------------------------------------------------------------------------------------------------
            //------------------------------------------------------------------------------------------------------------------------------


                LogWrite.addEntry("No update detected. Checking for packages.");
                LogWrite.addEntry("App.StartUp() Patch check section: Entering section.");
                // An empty array counts as up to date. A null array would throw here and end in
                // LoadingVM's catch with a report and exit.
                if (GlobalDataClass.strArrayGARRIRADetectObjectList.Length > 0)
                {
                    LogWrite.addEntry("App.StartUp() Updates or patches detected: Entering section.");

                    //Send off pending updates message to reporting system
                    cf.SendPendingUpdatesMessage();

                    //User has already accepted any system updates via the prompt before the update needed
                    if (GlobalDataClass.OptionM && !GlobalDataClass.UserAlreadyAcceptedUpdatePrompt)
                    {
                        // Only a /m run without /promptaccept stops to ask. /m alone returns
                        // UserUpdatePromptNeeded, while /m /promptaccept, or /a without /m, goes
                        // on to PostPromptForUpdateActions.
                        cf.killProcess("WaitWindow.exe", true);
                        LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: WaitWindow.exe closed.");
                        LogWrite.addEntry("App.StartUp() Updates or patches detected: Option M detected: Prompting user to apply updates.");
                        return "UserUpdatePromptNeeded";
                    }
                    else
                    {
                        return PostPromptForUpdateActions(GlobalDataClass.ServerLocation);
                    }
                }
                else
                {
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: Entering section.");
                    // With no detections, a no-pending message is sent and WaitWindow.exe is
                    // closed. The status file is then created through CreateXMLStatusFile, or,
                    // when it already exists, edited to Pending = "0". After that, SystemUpToDate
                    // is returned.
                    cf.SendNoPendingUpdatesMessage();
                    cf.killProcess("WaitWindow.exe", true);
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: WaitWindow closed.");

                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
                    if (!File.Exists(GlobalDataClass.XMLfilePath))
                    {
                        LogWrite.addEntry("App.StartUp(): Updates or patches not detected: Status file not detected: Creating status file.");
                        cf.CreateXMLStatusFile();
                    }
                    else
                    {
                        LogWrite.addEntry("App.StartUp(): Updates or patches not detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"0\".");
                        cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "0");
                    }
                    LogWrite.addEntry("App.StartUp() Updates or patches not detected: Exiting application.");
                    return "SystemUpToDate";
                }
        }

        /// <summary>
        /// Decides what happens after updates are found. Without GARRIRAFixFlag, the work is handed to
        /// a scheduled HPSFfix task and this process exits. With the flag set, it returns
        /// "InstallPatches", or "NoInternetInstall" if the connection has dropped.
        /// </summary>
        internal string PostPromptForUpdateActions(string strServerLocation)
        {
            //Check for Silent, Close windows and Continue if True.
            bool boolSilenceAndOptinCheckForPatchInstall = CheckSilenceAndOptinForPatchInstall();

            // True when the run is not silent or install opt-in is set. For example, /s with
            // install opt-in off goes to ScheduledTaskNoPriorityActions, which ends the process
            // with code 0.
            if (boolSilenceAndOptinCheckForPatchInstall)
            {
                //Create HPSFfix to generate thread separation
                if (!GlobalDataClass.GARRIRAFixFlag)
                {
                    // CreateCallThreadSeperation exits the process with code 1 when the HPSFfix
                    // download returns 0. Control comes back here only on a nonzero download code,
                    // and GeneralErrorOccurred then reaches LoadingVM.
                    CreateCallThreadSeperation(strServerLocation);
                    return "GeneralErrorOccurred";
                }
                else
                {
                    //Check Internet connection
                    bool boolInternetConnected = cf.checkInternet();
                    // Going offline at this point gives NoInternetInstall, which LoadingVM shows
                    // as the NoInternet overlay with Install as the caller.
                    if (boolInternetConnected == false)
                    {
                        LogWrite.addEntry("DrariRixLoading(): Not connected to Internet.");
                        return "NoInternetInstall";
                    }

                    LogWrite.addEntry("All requirements met.  Proceed to Update/Patch installation");
                    LogWrite.addEntry("App.StartUp(): Navigating to Install page.");

                    //Say you need an install
                    return "InstallPatches";
                }
            }
            else
            {
                // For a silent run without install opt-in, ScheduledTaskNoPriorityActions records
                // Pending = 1 and exits with code 0.
                LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                ScheduledTaskNoPriorityActions();
            }
            return "SystemUpToDate";
        }

        /// <summary>
        /// Downloads HPSFfix and runs it as a separate scheduled task, then exits with code 1.
        /// /NoNewDrariRix is added only on this path, unlike the self-update task earlier.
        /// </summary>
        internal void CreateCallThreadSeperation(string strServerLocation)
        {
            LogWrite.addEntry("HPSFfix not detected. Scheduling HPSFfix to create thread seperation");

            //Download Cab File, Verify, and Extract
            int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = cf.downloadVerifyExtractCabFile("HPSFfixEXE.cab", strServerLocation);
            LogWrite.addEntry("App.StartUp(): intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode);
            intReturnCode = intReturnCode + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
            LogWrite.addEntry("App.StartUp(): intReturnCode = " + (intReturnCode).ToString());

            // On a nonzero download code the method returns without creating a task or exiting,
            // leaving the caller to report GeneralErrorOccurred.
            if (intDownloadVerifyExtractHPSFfixEXECabFileReturnCode == 0)
            {
                LogWrite.addEntry("App.StartUp(): Creating HPSFfix.exe task to launch.");
                                                
                string strCmdPathHPSFfix = strDrariRixPath + @"HPSFfix.exe";

                // The switches follow the same order as the self-update task. For example, /a with
                // launch point X and no prompt accepted gives "/hpsffix /a /p X /NoNewDrariRix".
                string strTaskArgsHPSFfix = "/hpsffix";
                if (GlobalDataClass.OptionS)
                {
                    strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /s";
                }
                if (GlobalDataClass.OptionA)
                {
                    strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /a";
                }
                if (GlobalDataClass.OptionM)
                {
                    strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /m";
                }

                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /p " + GlobalDataClass.strLaunchPoint;
                if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == true)
                {
                    strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /promptaccept";
                }
                strTaskArgsHPSFfix = strTaskArgsHPSFfix + " /NoNewDrariRix";
                LogWrite.addEntry("App.StartUp(): strTaskArgs = " + strTaskArgsHPSFfix);

                // Uses the same task name and folder as the self-update hand-off.
                // deleteDrariRixScheduledTasks removes the task again at the next start.
                intReturnCode = intReturnCode + cf.CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strCmdPathHPSFfix, strTaskArgsHPSFfix, !GlobalDataClass.Visibility);

                LogWrite.addEntry("App.StartUp(): Sleeping 3 seconds while task is created.");
                Thread.Sleep(3000);

                LogWrite.addEntry("App.StartUp(): Launching HPSFfix task.");
                cf.startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");

                LogWrite.addEntry("App.StartUp(): Sleeping 10 seconds while task is launched.");
                Thread.Sleep(10000);
                // Exit code 1 ends this process after the task has been started. The two fixed
                // sleeps put 13 seconds between task creation and exit.
                Environment.Exit(1);
            }
        }

        /// <summary>
        /// Closes WaitWindow.exe on every call, so callers need not close it. Returns false only
        /// for a silent run (OptionS true) with InstallOptIn false, and true for every other
        /// combination.
        /// </summary>
        internal bool CheckSilenceAndOptinForPatchInstall()
        {
            //Close Wait Window
            cf.killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.StartUp(): WaitWindow.exe closed.");

            //Continue with install if not silent or install optin is set
            if (GlobalDataClass.OptionS == false || GlobalDataClass.InstallOptIn)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        /// <summary>
        /// Records a pending update instead of installing it: WaitWindow.exe is closed, the status
        /// file is created when missing, /Status/Pending is set to "1", and the process exits with
        /// code 0. These are the same steps the two component branches of PerformDrariRixLoading
        /// take inline.
        /// </summary>
        internal void ScheduledTaskNoPriorityActions()
        {
            cf.killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
            if (!File.Exists(GlobalDataClass.XMLfilePath))
            {
                LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
            }
            LogWrite.addEntry("App.OnStartup(): Updates or patches detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
            cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "1");

            Environment.Exit(0);
        }

        /// <summary>
        /// Reads the server flags into locals that share the field names, so the fields stay
        /// unchanged and only the reporting flag is logged. Any exception, such as an array shorter
        /// than three, is caught and dropped.
        /// </summary>
        private void grabVersionInfo(string ServerLocation)
        {
            try
            {
                //Check versions on the server
                LogWrite.addEntry("App(): Checking XML version file from server for DrariRix and HPSFdetect.");
                bool[] GetHPSFversionXMLArray = cf.GetHPSFversionXML(ServerLocation);
                bool boolDrariRixCheck = GetHPSFversionXMLArray[0];
                bool boolHPSFdetectCheck = GetHPSFversionXMLArray[1];
                bool boolReportingEnabled = GetHPSFversionXMLArray[2];

                //Check for reporting enabled
                LogWrite.addEntry("App(): boolReportingEnabled = " + boolReportingEnabled);
            }
            catch
            {

            }
        }

        /// <summary>
        /// Asks the Windows Network List Manager COM object for IsConnectedToInternet. Any
        /// exception, including failure to create the COM object, is logged and treated as not
        /// connected.
        /// </summary>
        private bool checkInternet()
        {
            try
            {                
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Entering method.");
                bool isNetConnected = false;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected initialized to false.");

                NETWORKLIST.NetworkListManager nlm = new NETWORKLIST.NetworkListManager();
                isNetConnected = nlm.IsConnectedToInternet;

                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected = " + isNetConnected);
                return isNetConnected;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Catch statement: ex = " + ex.Message);
            }

            return false;
        }

        /// <summary>
        /// Tasks are deleted by name through the shared settings object. This runs on every start,
        /// before any task is created in this run.
        /// </summary>
        private void deleteDrariRixScheduledTasks()
        {
            LogWrite.addEntry("App(): Delete Task Scheduler tasks.");
            SFSettings.deleteTask("HPSFfix");
            SFSettings.deleteTask("HPSFpostpone");
            SFSettings.deleteTask("HPSFretry");
            SFSettings.deleteTask("DrariRix");
        }

        /// <summary>
        /// Applied in the order A, M, S, so /s wins on Visibility even when /a or /m is also given.
        /// Exits at once if a silent run finds GARRIRA already running.
        /// </summary>
        private void setArgumentOverrides()
        {
            //Check A Override
            LogWrite.addEntry("App(): Checking for parameter A overrides.");
            // /a forces visibility, update opt-in and install opt-in on. For example, /a /s ends
            // with Visibility false but InstallOptIn true, so that silent run still passes the
            // install opt-in tests.
            if (GlobalDataClass.OptionA)
            {
                LogWrite.addEntry("App(): Option A detected.");
                GlobalDataClass.Visibility = true;
                GlobalDataClass.InstallOptIn = true;
                boolUpdateOptIn = true;
                LogWrite.addEntry("App(): Option A detected: boolVisibility = true");
                LogWrite.addEntry("App(): Option A detected: boolUpdateOptIn = true");
            }

            //Check M Override
            LogWrite.addEntry("App(): Checking for parameter M overrides.");
            // /m turns on visibility and update opt-in but leaves InstallOptIn as stored. For
            // example, /m /s with install opt-in off still returns UserUpdatePromptNeeded when
            // only packages are found, because that test does not look at OptionS.
            if (GlobalDataClass.OptionM)
            {
                LogWrite.addEntry("App(): Option M detected.");
                GlobalDataClass.Visibility = true;
                boolUpdateOptIn = true;
                LogWrite.addEntry("App(): Option M detected: boolVisibility = true");
                LogWrite.addEntry("App(): Option M detected: boolUpdateOptIn = true");
            }

            //Check S Override
            LogWrite.addEntry("App(): Checking for parameter S overrides.");
            // /s is applied last, so it wins on Visibility. It only clears Visibility;
            // InstallOptIn and update opt-in keep their stored values or the values set by /a or
            // /m.
            if (GlobalDataClass.OptionS)
            {
                LogWrite.addEntry("App(): Option S detected.");
                GlobalDataClass.Visibility = false;
                LogWrite.addEntry("App(): Option S detected: boolVisibility = false");

                //If GARRIRA is already running Close
                if (csSettings.isTaskRunning("GARRIRA"))
                {
                    // A silent run does not start while GARRIRA's task is running. WaitWindow.exe
                    // is closed and the process exits with code 0 before the task cleanup and
                    // internet check.
                    LogWrite.addEntry("App(): Option S detected: GARRIRA.exe already running");
                    cf.killProcess("WaitWindow.exe", true);
                    LogWrite.addEntry("App.StartUp(): Option S detected: GARRIRA.exe already running: WaitWindow.exe closed.");
                    Environment.Exit(0);
                }
            }
        }

        /// <summary>
        /// Loads the stored update, install and visibility settings. This must run before
        /// setArgumentOverrides, or it would overwrite the switch overrides.
        /// </summary>
        private void checkOptinInstallVisibleStatus()
        {
            //Check for Update Optin Property
            LogWrite.addEntry("App(): Checking for Update Optin status.");
            boolUpdateOptIn = cf.getUpdateOptinStatus();
            LogWrite.addEntry("App(): boolUpdateOptIn = " + boolUpdateOptIn);

            //Check for Install Optin Property
            LogWrite.addEntry("App(): Checking for Update Install status.");
            GlobalDataClass.InstallOptIn = cf.getUpdateInstallStatus();
            LogWrite.addEntry("App(): GlobalDataClass.InstallOptIn = " + GlobalDataClass.InstallOptIn);

            //Check for Display Optin Property
            LogWrite.addEntry("App(): Checking for Visibility Optin status.");
            GlobalDataClass.Visibility = cf.getVisibilityStatus();
            LogWrite.addEntry("App(): GlobalDataClass.Visibility = " + GlobalDataClass.Visibility);
        }

        /// <summary>
        /// Element 0 of GetCommandLineArgs is the program path, so the array is not empty and the
        /// path is logged as Argument 1. Matching is case-insensitive through ToLower, and this
        /// method only sets flags to true, never back to false.
        /// </summary>
        private void LoadAppArguments()
        {
            //Check for Command Line Arguements
            LogWrite.addEntry("App(): Getting Command Line Args.");
            string[] argsCommandLine = Environment.GetCommandLineArgs();
            if (argsCommandLine.Length > 0)
            {
                LogWrite.addEntry("App(): Arguments detected.");
                for (int index = 0; index < argsCommandLine.Length; index++)
                {
                    LogWrite.addEntry("App(): Argument " + (index + 1) + " : " + argsCommandLine[index]);

                    //Check Silent Switch
                    if (argsCommandLine[index].ToLower() == "/s")
                    {
                        LogWrite.addEntry("App(): Argument /s detected.");
                        GlobalDataClass.OptionS = true;
                    }

                    //Check Launch Point Switch, read in value
                    if (argsCommandLine[index].ToLower() == "/p" && index + 1 < argsCommandLine.Length)
                    {
                        // /p takes the next element as its value, and that element is still tested
                        // as a switch on the next pass. For example, "/p /s" sets strLaunchPoint
                        // to "/s" and also sets OptionS. A trailing /p with no value is ignored.
                        LogWrite.addEntry("App(): Argument /p detected determining launch point.");
                        GlobalDataClass.strLaunchPoint = argsCommandLine[index + 1];
                        LogWrite.addEntry("App(): Launch point = " + GlobalDataClass.strLaunchPoint);
                    }

                    //Check Always Switch
                    if (argsCommandLine[index].ToLower() == "/a")
                    {
                        LogWrite.addEntry("App(): Argument /a detected.");
                        GlobalDataClass.OptionA = true;
                    }

                    //Check Manual Switch
                    if (argsCommandLine[index].ToLower() == "/m")
                    {
                        LogWrite.addEntry("App(): Argument /m.");
                        GlobalDataClass.OptionM = true;
                    }

                    //Check PromptAccept Switch
                    if (argsCommandLine[index].ToLower() == "/promptaccept")
                    {
                        LogWrite.addEntry("App(): Argument /promptaccept.");
                        GlobalDataClass.UserAlreadyAcceptedUpdatePrompt = true;
                        LogWrite.addEntry("App(): boolUserAlreadyAcceptedUpdatePrompt = true");
                    }

                    //Check GARRIRAFixFlag
                    bool boolGARRIRAFixFlagOverride = false;
                    // The registry is read once for every argument. When the override is "1",
                    // GARRIRAFixFlag is set even without /hpsffixflag on the command line.
                    string strGARRIRAFixFlagOverride = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\GARRIRAFixFlagOverride");
                    if (strGARRIRAFixFlagOverride == "1")
                    {
                        boolGARRIRAFixFlagOverride = true;
                    }
                    if (argsCommandLine[index].ToLower() == "/hpsffixflag" || boolGARRIRAFixFlagOverride)
                    {
                        LogWrite.addEntry("App(): Argument /hpsffixflag.");
                        GlobalDataClass.GARRIRAFixFlag = true;
                        LogWrite.addEntry("App(): boolGARRIRAFixFlag = true");
                    }
                }
            }
        }

        /// <summary>
        /// The comparison ignores case, so "True" or "TRUE" from DetectDebug also turns debug mode
        /// on.
        /// </summary>
        private void DebugDetect()
        {
            if (cf.DetectDebug().ToLower() == "true")
            {
                boolDebug = true;

                LogWrite.addEntry("App(): Debug Registry detected.  boolDebug = 'true'");
            }
        }

        /// <summary>
        /// Deletes the previous log before any entry of this run is written, and creates the Logs
        /// folder when it is missing.
        /// </summary>
        private void SetLogging()
        {
            LogWrite.deleteLogFile();

            dt = DateTime.Now;

            if (!(Directory.Exists(strInstallLogFilePath)))
            {
                Directory.CreateDirectory(strInstallLogFilePath);
            }
        }

        /// <summary>
        /// Runs before SetLogging, so a second instance exits with code 0 without deleting or
        /// writing the running instance's log. The IssueResult property is set just before that
        /// exit.
        /// </summary>
        private void UpdaterInstanceCheck()
        {
            //DrariRix already running
            if (SingleInstance.isTaskRunning())
            {
                App.Current.Properties["IssueResult"] = "DrariRixAlreadyRunning";
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Runs before the translation files, switches and settings are read. A busy DORDALIO ends
        /// the run with code 0 whatever switches were passed, after closing WaitWindow.exe.
        /// </summary>
        private void DORDALIOIdleCheck()
        {
            //DORDALIO not idle
            if (cf.IsDORDALIOIdle() == false)
            {
                LogWrite.addEntry("App(): DORDALIO Not Idle");
                cf.killProcess("WaitWindow.exe", true);
                Environment.Exit(0);
            }
        }
    }
}
