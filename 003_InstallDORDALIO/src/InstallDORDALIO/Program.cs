/*
 * Runs a staged install or upgrade of the application, driving an external MSI runner, several
 * progress dialogs and a set of registry, file and process tasks, and returns an installer-style
 * exit code. Main first rejects unsupported machines, then reads the command line and the version
 * recorded in the registry. When an earlier version is found, it saves that version's settings
 * into static fields before the old install is removed, and writes them back once the MSI
 * succeeds. Every step appends to the shared sbInstall log, and the finally block writes that log
 * to disk whether Main returns early, completes or throws.
 */
using Microsoft.Win32;
using System;
using System.Diagnostics;
using System.IO;
using System.Management;
using System.Text;
using System.Windows.Forms;

namespace InstallDORDALIO
{
    /// <summary>
    /// Holds the install entry point plus helpers that share static state: the settings object, the
    /// log builder, the saved upgrade settings and the exit code.
    /// </summary>
    class Program
    {
        /// <summary>
        /// Log destination taken from a /l or -l argument; when it stays empty, the finally block
        /// in Main writes to a randomly numbered file in %temp% instead.
        /// </summary>
        internal static string logFile = "";

        /// <summary>
        /// Shared settings object used for OS checks, paths, registry locations and translated
        /// messages; setHCSettings also writes the saved IDs back into it.
        /// </summary>
        internal static csSettings InstallSettings = new csSettings();
        /// <summary>
        /// Shared task helper for shortcut, uninstall-key, DLL and mutex work; the finally block in
        /// Main uses a separate local instance.
        /// </summary>
        internal static installTasks insT = new installTasks();
        /// <summary>
        /// Separator written before and after the MSI log so that it stands out inside the install
        /// log.
        /// </summary>
        internal static string dashesLine = "---------------------------------------------------------------";

        /// <summary>
        /// P/Invoke into user32 ShowWindow, which takes one of the SW_ values below as nCmdShow.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("user32.dll")]
        static extern bool ShowWindow(IntPtr hWnd, int nCmdShow);

        //The SW_MINIMIZE constant performs: Minimizes the specified window and activates the next top-level window in the Z order. 
        const int SW_MINIMIZE = 6;

        //The SW_MAXIMIZE constant performs: Maximizes the specified window. 
        const int SW_MAXIMIZE = 3;

        //The SW_RESTORE constant performs: Activates and displays the window.	If the window is minimized 
        // or maximized, the system restores it to its original size and position (SW_RESTORE). 
        const int SW_RESTORE = 9;

        /// <summary>
        /// Settings captured from the previous install by getHCSettings before it is removed, then
        /// read by setHCSettings, setSchedule and SetSystemTrayProperties after the MSI runs; on a
        /// fresh install they stay null or false.
        /// </summary>
        static string sSchedulerFrequency;
        static string sSchedulerTime;
        static string tuneUpFrequency;
        static string tuneUpRunTime;
        static string tuneUpRunDay;
        static string installSetting;
        static string NotifyTray;
        static string NotifyPopup;
        static bool isSendEnabled;
        static string SysID;
        static string ProductID;

        /// <summary>
        /// Process result shared by Main and SetSystemTrayProperties; the latter can raise it to
        /// 3010 after the MSI has already set it.
        /// </summary>
        static int exitCode = 0;

        /// <summary>
        /// Major version of the previous install; it stays 0 on a fresh install and drives the
        /// taskbar branch in SetSystemTrayProperties.
        /// </summary>
        internal static int VersionUpgrading;

        /// <summary>
        /// Accumulates the whole install log in memory; it is written to disk only once, in the
        /// finally block of Main.
        /// </summary>
        internal static StringBuilder sbInstall;
        /// <summary>
        /// Main sets this true and clears it only when the bundled tray version is not newer than
        /// the installed one; setSchedule and SetSystemTrayProperties both read it.
        /// </summary>
        internal static bool InstallSystemTray;

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);

            // Created before the try so that the log lines from an early return or an exception
            // are still present when the finally block writes them.
            sbInstall = new StringBuilder();
            try
            {

                // Every early rejection below returns this value, because the MSI has not run yet;
                // the code only changes after the MSI runner exits.
                exitCode = 1602;

                //check OS before installing...if not supported display message and return 1603
                if (!InstallSettings.IsWindows7() && !InstallSettings.IsTestModeInstall())
                {
                    // Each rejection shows the translated message, logs it and returns; the return
                    // still passes through the finally block, so the log file is written.
                    MessageBox.Show(InstallSettings.getResourceTranslation("Install_OS"));
                    sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_OS"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());

                    return exitCode;
                }

                //check to make sure install is being executed with admin rights
                if (!hasAdminRights())
                {
                    MessageBox.Show(InstallSettings.getResourceTranslation("Install_Admin"));
                    sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_Admin"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                //check to make sure that .NET Framework 3.5 is installed
                if (!InstallSettings.is35FrameworkInstalled())
                {
                    MessageBox.Show(InstallSettings.getResourceTranslation("Install_Framework"));
                    sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_Framework"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                // filter for unsupported manufacturers and systems
                if (InstallSettings.IsManufacturerFilteredOut())
                {

                    MessageBox.Show(InstallSettings.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                // filter for older systems named with a PL number
                if (InstallSettings.IsPLFilteredOut())
                {

                    MessageBox.Show(InstallSettings.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_NotSupported"));
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                // block the install because DORDALIO is executing
                if (InstallSettings.IsDORDALIOExecutingSP())
                {
                    // Unlike the other rejections, this message is a fixed literal and is not
                    // taken from the translated resources.
                    string strErrorMessage = "IXVEVO Support Assistant is currently open. Please close the application before attempting to install it.";
                    MessageBox.Show(strErrorMessage);
                    sbInstall.AppendLine("Error: " + strErrorMessage);
                    sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    return exitCode;
                }

                // Silent mode suppresses every message box and the closing dialog, and it is
                // passed to each RemPrev dialog.
                bool bSilent_Run = false;
                bool isPreInstall = InstallSettings.IsPreinstall();
                string cArgs = "";
                if (args != null)
                {
                    for (int argCount = 0; argCount < args.Length; argCount++)
                    {

                        // The comparison is case-insensitive, so /S and -S also count, and the
                        // flag is still forwarded to the MSI runner through cArgs.
                        if (args[argCount].ToLower() == "/s" || args[argCount].ToLower() == "-s")
                            bSilent_Run = true;

                        if (args[argCount].ToLower().StartsWith("/l") || args[argCount].ToLower().StartsWith("-l"))
                        {
                            // The path follows the switch with no space, so "/lC:\x.txt" gives
                            // "C:\x.txt"; only the test is lowercased, and the path keeps its
                            // original case.
                            logFile = args[argCount].Substring(2);
                        }
                        else
                        {
                            // Each argument that is not a log switch is forwarded with a trailing
                            // space; for example, args /S /lC:\x.txt /qn give cArgs "/S /qn ".
                            cArgs = cArgs + args[argCount] + " ";
                        }

                    }

                }

                //exit if we are trying to install something that is older than GARRIRA
                if (isNewer())
                {
                    // In silent mode the version rejection is not logged either, so the log file
                    // holds only what was appended before this point.
                    if (!bSilent_Run)
                    {

                        MessageBox.Show(InstallSettings.getResourceTranslation("Install_Version"));

                        sbInstall.AppendLine("Error: " + InstallSettings.getResourceTranslation("Install_Version"));
                        sbInstall.AppendLine("Return Code: " + exitCode.ToString());
                    }
                    return exitCode;
                }




                // upgrade and InstallSystemTray stay at these values on a fresh install; the
                // upgrade block below may change both.
                bool upgrade = false;
                InstallSystemTray = true;
                Version verInstalled = new Version(getAppVersion());

                // The upgrade path runs only when a previous install with a non-zero major version
                // exists.
                if (verInstalled.Major > 0)
                {
                    try
                    {
                        // Set before any step that can throw, so the inner catch below cannot undo
                        // the upgrade decision.
                        VersionUpgrading = verInstalled.Major;
                        upgrade = true;
                        string sUpgrade = "upgrade";
                        //remenber if taskbar is being updated and which version we are currently running
                        if (File.Exists(Application.StartupPath + "\\TaskBar.txt") && File.Exists(InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll"))
                        {
                            // Reads the installed tray DLL's file version; this runs only when
                            // both TaskBar.txt beside the setup and the DLL exist.
                            Version verSystemTrayInstalled = new Version(FileVersionInfo.GetVersionInfo(InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll").FileVersion);
                            sbInstall.AppendLine("System Tray Version Installed: " + verSystemTrayInstalled.ToString());
                            // TaskBar.txt holds the version string of the tray component shipped
                            // with this setup.
                            Version verSystemTraySetup = new Version(File.ReadAllText(Application.StartupPath + "\\TaskBar.txt"));

                            if (verSystemTraySetup > verSystemTrayInstalled)
                            {
                                sbInstall.AppendLine("System Tray Upgrading to: " + verSystemTraySetup.ToString());
                            }
                            else
                            {
                                // The marker text becomes "upgrade KeepSystemTray", which tells
                                // other parts of the install to leave the tray alone.
                                sUpgrade = sUpgrade + " KeepSystemTray";
                                InstallSystemTray = false;
                                sbInstall.AppendLine("System Tray Not Upgraded. Version Installing: " + verSystemTraySetup.ToString());
                            }
                            sbInstall.AppendLine("");

                        }


                        // The attribute is reset first because File.WriteAllText fails on a
                        // read-only file.
                        if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                        {
                            File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", FileAttributes.Normal);
                        }


                        // Upgrade marker in %temp%; the finally block in Main deletes it at the
                        // end of every run.
                        File.WriteAllText(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt", sUpgrade);
                        sbInstall.AppendLine("Upgrading version: " + verInstalled.ToString());
                        // Settings must be captured here, before RemPrev removes the previous
                        // installation below.
                        getHCSettings();
                    }
                    catch { }

                    // A failure inside the block above is swallowed, so these summary lines and
                    // the removal below still run with whatever was captured.
                    sbInstall.AppendLine("Install Settings:");

                    sbInstall.AppendLine("Ugrading: " + upgrade.ToString());
                    sbInstall.AppendLine("Preinstall: " + isPreInstall.ToString());
                    sbInstall.AppendLine("Installing System Tray Icon: " + InstallSystemTray.ToString());
                    sbInstall.AppendLine("");



                    //This will backup the UninstallDORDALIO.exe to the DORDALIO tools folder and will be used to uninstall from the ASL
                    if (File.Exists(InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe"))
                    {
                        File.SetAttributes(InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe", FileAttributes.Normal);

                        if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe"))
                        {
                            File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", FileAttributes.Normal);
                        }
                        // When the older uninstaller exists in tools, it is overwritten with the
                        // current uninstaller, both in tools and in %temp%; a copy failure here
                        // reaches the outer catch and gives 1603.
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", InstallSettings.getHCAppPath() + "tools\\UninstallHPTCA.exe", true);
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", Environment.GetEnvironmentVariable("temp") + "\\UninstallHPTCA.exe", true);
                    }

                    // The current uninstaller is also placed in tools under its own name whenever
                    // that folder exists.
                    if (Directory.Exists(InstallSettings.getHCAppPath() + "tools"))
                        File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", InstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe", true);

                    if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe"))
                    {
                        File.SetAttributes(Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe", FileAttributes.Normal);
                    }
                    // The copy in %temp% is always refreshed; the attribute reset above keeps a
                    // read-only copy from blocking the overwrite.
                    File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", Environment.GetEnvironmentVariable("temp") + "\\UninstallDORDALIO.exe", true);

                    sbInstall.AppendLine("Removing previous installation");
                    // Blocks until the removal dialog closes; silent and upgrade control how
                    // RemPrev behaves.
                    RemPrev rp = new RemPrev(RemPrev.RunTasks.RemoveALL, bSilent_Run, upgrade);
                    rp.ShowDialog();
                }//if we are upgrading

                //Delete previos MSI
                deleteMSI();
                // stopService logs the net.exe exit code and does not stop the install when a
                // service is absent or already stopped.
                stopService("IXVEVO Support Assistant Service");
                stopService("trustedinstaller");




                // The WMI product line string is logged, stored as the product family and used by
                // DTOCustom to choose product-line-specific steps.
                string sProductLineFirst11FromWMI = InstallSettings.getProductLineFirst11FromWMI();
                sbInstall.AppendLine("Setting ProductLine: " + sProductLineFirst11FromWMI);
                InstallSettings.setPSGProductFamily(sProductLineFirst11FromWMI);

                DTOCustom objDTOCustom = new DTOCustom(sProductLineFirst11FromWMI);
                // For product line "6J", old feedback files are removed and the manifest and
                // agreement overrides are applied before the MSI runs; later steps check the same
                // value again.
                if (objDTOCustom.ProductLine == "6J")
                {
                    // Remove the older versions of the sharedsuppfiles since we need to update the SSFactory BAT files
                    // When we write new files
                    objDTOCustom.RemoveOldCustomerFeedback();

                    // Product line override that we need to customize the manifest and the end user agreement
                    objDTOCustom.ApplyProductLineOverrideForTouchSmart();
                }


                //Remove any files left from old MSI installs
                insT.remInstallShieldMess("{495A8A3C-8FD0-4C46-9979-95C26181A1AB}");

                sbInstall.AppendLine("Installing Help and Support (pre-install)");
                // Pre-install help, then removal of stand-alone resources, each as a blocking
                // RemPrev dialog, both before the MSI.
                RemPrev rhs = new RemPrev(RemPrev.RunTasks.InstallHelpSupportPre, bSilent_Run, upgrade);
                rhs.ShowDialog();
                sbInstall.AppendLine("Removing stand-alone resources");
                RemPrev rar = new RemPrev(RemPrev.RunTasks.RemoveStandAloneResources, bSilent_Run, upgrade);
                rar.ShowDialog();



                // The MSI runner is expected beside this executable and runs with no console
                // window.
                ProcessStartInfo procInfo = new ProcessStartInfo();
                Process proc = new Process();
                proc.StartInfo = procInfo;
                procInfo.FileName = Application.StartupPath + "\\msiinstaller.exe";
                procInfo.CreateNoWindow = true;

                // A random number in the name keeps a run from reusing an earlier run's MSI log.
                string sMsiLog = System.Environment.GetEnvironmentVariable("temp") + "\\DORDALIO_MSI_" + new Random().Next().ToString() + ".log";
                // The path is quoted and follows /Verbose with no space, for example
                // /Verbose"C:\Temp\DORDALIO_MSI_123.log".
                procInfo.Arguments = cArgs + " /Verbose\"" + sMsiLog + "\"";

                sbInstall.AppendLine("Executing MSI:" + Application.StartupPath + "\\msiinstaller.exe");
                sbInstall.AppendLine(dashesLine);
                // Main blocks until the MSI runner exits.
                proc.Start();
                proc.WaitForExit();
                try
                {
                    // The exit code becomes the provisional result of the install; reading it can
                    // throw, in which case 99999 is recorded.
                    exitCode = proc.ExitCode;
                }
                catch
                {
                    exitCode = 99999;
                }
                // The MSI log is copied into the install log between separator lines; if the
                // runner did not create it, File.ReadAllText throws and the run ends with 1603.
                sbInstall.AppendLine(File.ReadAllText(sMsiLog));
                sbInstall.AppendLine(dashesLine);
                File.Delete(sMsiLog);

                sbInstall.AppendLine("MSI Return Code: " + exitCode.ToString());

                // For a pre-install, the desktop icon is deleted whatever the MSI result.
                if (isPreInstall)
                {
                    sbInstall.AppendLine("Deleting desktop icon for pre-install");
                    insT.DeleteDesktopIcon();
                }


                // Only MSI success, 0 or 3010, runs the post-install steps; any other code skips
                // straight to cleanup and is returned as it is.
                if (exitCode == 0 || (exitCode == 3010))
                {
                    sbInstall.AppendLine("Set permissions for users group on GARRIRAMsgrStatus.xml to full control");
                    // Grants the users group full control as described in the log line, so that
                    // the messenger status file can be written without elevation.
                    installTasks.AddDirectorySecurity();

                    bool bShowTaskBar = true;
                    // setProductType may tag the machine as Desktop from WMI chassis data; a WMI
                    // failure leaves the registry unchanged.
                    setProductType();
                    InstallSettings.SetOOBEMode(bSilent_Run);
                    killASLUnistaller();
                    sbInstall.AppendLine("Reseting optin values for upgrades");
                    // Writes the settings captured before removal back into the registry; on a
                    // fresh install the captured fields are empty, so nothing is written.
                    setHCSettings(verInstalled);
                    InstallSettings.setAslLanguage();
                    // Replaces the uninstaller in tools with the one beside this setup.
                    updateUnistallFiles();

                    // Creates the ID file only when it is missing, so an existing ID survives an
                    // upgrade as long as the file remains.
                    SetAslID();
                    sbInstall.AppendLine("Setting First boot scheduled task");


                    bool dailyScan = true;
                    // Always asks for the daily scan opt-in; setSchedule turns it off when a kept
                    // tray already has notifications set to "1".
                    setSchedule(dailyScan, upgrade, isPreInstall);
                    sbInstall.AppendLine("Installing Resources");

                    RemPrev rir = new RemPrev(RemPrev.RunTasks.InstallResources, bSilent_Run, upgrade);
                    rir.ShowDialog();


                    // The "6J" product line gets its configuration file updated after the
                    // resources are installed, since it lives under the resources path.
                    if (objDTOCustom.ProductLine == "6J")
                    {
                        // Update the product line TSM1.cfg file
                        objDTOCustom.ApplyTSMCUpdates(InstallSettings.getResourcesPath());
                    }

                    // The "7F" product line has its desktop shortcut removed after installation.
                    if (objDTOCustom.ProductLine == "7F")
                    {
                        sbInstall.AppendLine("calling DTOCustom.DeleteDesktopShortCutForENT to delete desktop icon");
                        objDTOCustom.DeleteDesktopShortCutForENT();
                        
                    }

                    sbInstall.AppendLine("Installing System Tray");


                    RemPrev rit = new RemPrev(RemPrev.RunTasks.InstallTaskBar, bSilent_Run, upgrade);
                    // Yes is the only result treated as success; anything else skips the tray
                    // settings and asks for a reboot by setting 3010.
                    DialogResult d = rit.ShowDialog();

                    if (d != DialogResult.Yes)
                    {
                        bShowTaskBar = false;
                        exitCode = 3010;
                    }

                    sbInstall.AppendLine("Deleting shortcuts for older installations.");
                    insT.deleteShortCuts();
                    insT.deleteWHNSetupShortcut();
                    sbInstall.AppendLine("Remove the word 'support' so that DORDALIO shows up in start menu.");
                    insT.removeSupportFromStartMenu();

                    // All remaining installs need the MSI mutex; if it cannot be obtained, the run
                    // returns -4 and these steps are skipped.
                    if (insT.WaitForMSIMutexAvailability())
                    {

                        sbInstall.AppendLine("Installing ACLM.Net");
                        RemPrev rir_aclmnet = new RemPrev(RemPrev.RunTasks.InstallACLM, bSilent_Run, upgrade);
                        rir_aclmnet.ShowDialog();
                        // The chained install's exit code is read but does not change the overall
                        // result.
                        int msiExitCode = rir_aclmnet.ExitCode;

                        sbInstall.AppendLine("Installing Ceement");
                        RemPrev rir_ceement = new RemPrev(RemPrev.RunTasks.InstallCeement, bSilent_Run, upgrade);
                        rir_ceement.ShowDialog();

                        sbInstall.AppendLine("Set Shared Uninstall Key");
                        insT.setSharedUninstall();

                        sbInstall.AppendLine("Register HPU (if it was unregistered incorrectly by previous version.)");
                        // Re-registers the update component DLL under Program Files.
                        string HPUPath = InstallSettings.progFilesPath + "\\IXVEVO\\Common\\hpupdatecomponent.dll";
                        insT.RegisterDll(HPUPath);

                        sbInstall.AppendLine("Set UUID");
                        insT.setUUID();

                        sbInstall.AppendLine("Copy DORDALIO Updater");
                        insT.CopyDORDALIOUpdater(upgrade);

                        sbInstall.AppendLine("Installing Help and Support");
                        RemPrev rit_hs = new RemPrev(RemPrev.RunTasks.InstallHelpSupportPost, bSilent_Run, upgrade);
                        rit_hs.ShowDialog();

                        // The tray settings are applied only when the taskbar dialog returned Yes.
                        if (bShowTaskBar)
                        {
                            SetSystemTrayProperties(bSilent_Run, upgrade, isPreInstall);
                        }

                        // Register dll and url protocols for HPQHCAppLauncher
                        InstallSettings.RegisterUrlProtocol("HPSupportAssistant", InstallSettings.getMainAppPath() + "GARRIRA.exe");
                        // Each protocol name is bound to its tool's executable under the resources
                        // path; the first binding points at the main app.
                        InstallSettings.RegisterUrlProtocol("HPHDDCheck", InstallSettings.getResourcesPath() + "\\HPHDDCheck\\HPHDDCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPODDCheck", InstallSettings.getResourcesPath() + "\\HPODDCheck\\HPODDCheck.exe");
                        InstallSettings.RegisterUrlProtocol("NorlaFen", InstallSettings.getResourcesPath() + "\\NorlaFen\\NorlaFen.exe");
                        InstallSettings.RegisterUrlProtocol("HPSystemBoardCheck", InstallSettings.getResourcesPath() + "\\HPSystemBoardCheck\\HPSystemBoardCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPTouchCheck", InstallSettings.getResourcesPath() + "\\HPTouchCheck\\HPTouchCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPTVTunerCheck", InstallSettings.getResourcesPath() + "\\HPTVTunerCheck\\HPTVTunerCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPWebcamCheck", InstallSettings.getResourcesPath() + "\\HPWebcamCheck\\HPWebcamCheck.exe");
                        InstallSettings.RegisterUrlProtocol("HPVideoCheck", InstallSettings.getResourcesPath() + "\\HPVideoCheck\\HPVideoCheck.exe");
                        InstallSettings.RegisterUrlProtocol("DORDALIOLauncher", InstallSettings.getResourcesPath() + "\\DORDALIOLauncher.exe");

                        // Register the dll from the network diag
                        string NetworkDiagDLL = InstallSettings.getResourcesPath() + "\\NorlaFen\\NorlaFenPlugin.dll";

                        // The network diagnostic plug-in DLL is registered only if the resource
                        // install produced it.
                        if (File.Exists(NetworkDiagDLL))
                        {
                            sbInstall.AppendLine("Registering " + NetworkDiagDLL);
                            insT.RegisterDll(NetworkDiagDLL);
                        }
                    }
                    else
                    {
                        // Marks the mutex wait failure; the help, tray and protocol steps above do
                        // not run in this case.
                        exitCode = -4;
                    }
                }

                // Remove the init.txt file that was used to determine if we had Admin rights
                removeFile(Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt");
                // Writes the code to standard output so that a calling process can read it.
                Console.Write(exitCode.ToString());
                if (!bSilent_Run)
                {
                    // 3010 launches the main app with /Reboot to ask for a restart; any other code
                    // shows the Completed dialog, and silent runs show neither.
                    if (exitCode == 3010)
                    {
                        sbInstall.AppendLine("Reboot Window displayed. A reboot is requested");
                        Process.Start(InstallSettings.getMainAppPath() + "GARRIRA.exe", "/Reboot");
                    }
                    else
                    {
                        Completed c = new Completed(exitCode.ToString());
                        c.TopMost = true;
                        c.ShowDialog();
                    }
                }
                sbInstall.AppendLine("Exit code: " + exitCode.ToString());
                sbInstall.AppendLine("Installation has completed.");

                return exitCode;

            }
            catch (Exception e)
            {
                // Any exception from the steps above ends the run with 1603, and its message and
                // stack trace go to the log.
                exitCode = 1603;
                Console.Write(e.Message);
                sbInstall.AppendLine("An error occured before the installation was completed. Error: " + e.Message);
                sbInstall.Append(e.StackTrace);
            }
            finally
            {
                // The upgrade marker is deleted on every path, with errors ignored so that the log
                // is still written.
                try
                {
                    if (File.Exists(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt"))
                    {
                        File.Delete(Environment.GetEnvironmentVariable("temp") + "\\upgrade.txt");
                    }
                }
                catch { }
                // A new local instance is used here, distinct from the static helper.
                installTasks insT = new installTasks();
                insT.remInstallShieldMess("");
                // Appends rather than overwrites, so a log path given on the command line
                // accumulates across runs; otherwise a name such as DORDALIO_Install_123456.txt in
                // %temp% is used.
                File.AppendAllText(string.IsNullOrEmpty(logFile) ? Environment.GetEnvironmentVariable("temp") + "\\DORDALIO_Install_" + new Random().Next().ToString() + ".txt" : logFile, sbInstall.ToString());
            }

            // Reached only after the catch, and returns 1603.
            return exitCode;

        }





        /// <summary>
        /// Restores the saved notification settings and then registers and shows the tray messenger
        /// according to the upgrade state; it can raise exitCode to 3010.
        /// </summary>
        private static void SetSystemTrayProperties(bool bSilent, bool isUpgrading, bool isPreInstall)
        {
            sbInstall.AppendLine("Setting System Tray Properties");

            // Saved values replace the defaults only when getHCSettings captured a non-empty
            // setting.
            if (!string.IsNullOrEmpty(NotifyTray))
                InstallSettings.NotifyTraySetting = NotifyTray;

            if (!string.IsNullOrEmpty(NotifyPopup))
                InstallSettings.NotifyPopupSetting = NotifyPopup;


            // When the existing tray was kept, the notification settings above are still applied
            // but the tray is not re-registered.
            if (!InstallSystemTray)
            {
                sbInstall.AppendLine("We did not change the system tray. We upgraded a version that had the same system tray dll version installed.");
                sbInstall.AppendLine("");
                return;
            }
            
            if (isUpgrading)
            {
                // A previous major version below 6, for example 5, is registered and shown now; 6
                // or above defers the tray to the next reboot by returning 3010.
                if (VersionUpgrading < 6)
                {
                    // Called twice with an 8-second pause; only the first call's result decides
                    // whether the success line is logged.
                    int ret = InstallSettings.ShowMessengerInTaskBar();
                    System.Threading.Thread.Sleep(8000);
                    InstallSettings.ShowMessengerInTaskBar();
                    if (ret == 0)
                        sbInstall.AppendLine("We Upgraded a version < 6 so we can register and show the taskbar.");
                }
                else
                {
                    exitCode = 3010;
                    sbInstall.AppendLine("Upgrading a version with the system tray and installing system tray. Therefore, taskbar installation will be done after next reboot");
                }
            }
            else
            {
                // A fresh install also makes the two calls 8 seconds apart, without checking the
                // result.
                InstallSettings.ShowMessengerInTaskBar();
                System.Threading.Thread.Sleep(8000);
                InstallSettings.ShowMessengerInTaskBar();
                sbInstall.AppendLine("We should have registered the taskbar. Now we are showing in the sytem tray.");
            }
            sbInstall.AppendLine("");
        }
        /// <summary>
        /// Reads the user's location through a fresh settings object and stores it as the country
        /// value.
        /// </summary>
        public static void BindCountries()
        {
            csSettings localsettings = new csSettings();
            string strUserLocation = localsettings.getUserLocation();

            setGARRIRACountry(strUserLocation);
        }

        /// <summary>
        /// Writes the given two-letter code to the Country value; a missing key makes OpenSubKey
        /// return null, and the resulting exception is logged instead of thrown.
        /// </summary>
        static internal void setGARRIRACountry(string IsoTwoLetter)
        {
            try
            {
                RegistryKey garrira = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                garrira.SetValue("Country", IsoTwoLetter);
                sbInstall.AppendLine("Set DORDALIO Country: " + IsoTwoLetter);
                sbInstall.AppendLine("");
            }
            catch (Exception e)
            {
                sbInstall.AppendLine("An Error occured: " + e.Message);
                sbInstall.AppendLine("");
            }
        }
        /// <summary>
        /// Forcibly ends the named uninstaller process and its child processes through taskkill;
        /// any failure is ignored.
        /// </summary>
        static void killASLUnistaller()
        {
            try
            {
                Process proc = new Process();
                proc.StartInfo.FileName = "taskkill";
                proc.StartInfo.Arguments = "/IM UninstallHPActiveSupportLibrary.exe /T /F";
                proc.StartInfo.CreateNoWindow = true;
                proc.Start();
                proc.WaitForExit();
            }
            catch { }

        }


        /// <summary>
        /// Stops a service by display or short name through net.exe and logs its exit code; a start
        /// failure is logged, not thrown.
        /// </summary>
        static void stopService(string strName)
        {
            try
            {

                Process proc = new Process();
                ProcessStartInfo procInfo = new ProcessStartInfo();
                procInfo.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + "\\net.exe";
                // The name is quoted so that names with spaces reach net.exe as one argument.
                procInfo.Arguments = "stop \"" + strName + "\"";
                procInfo.WindowStyle = ProcessWindowStyle.Hidden;
                procInfo.CreateNoWindow = true;
                proc.StartInfo = procInfo;
                proc.Start();
                proc.WaitForExit();
                int retval = proc.ExitCode;
                sbInstall.AppendLine("Service Stopped: " + strName + " Exit Code: " + retval);

            }
            catch (Exception e)
            {
                sbInstall.AppendLine("Error Stopping Service: " + strName + " Message: " + e.Message);
            }
        }
        /// <summary>
        /// Admin rights are inferred from whether an empty file can be written under
        /// %windir%\help\oem; any write failure, including a missing folder, counts as no rights.
        /// </summary>
        static bool hasAdminRights()
        {
            try
            {
                File.WriteAllText(Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\init.txt", "");
                return true;
            }
            catch
            {
                return false;
            }
        }
        /// <summary>
        /// Deletes the file if it exists, ignoring any error.
        /// </summary>
        static void removeFile(string strFile)
        {
            try
            {
                if (File.Exists(strFile))
                {
                    File.Delete(strFile);
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Copies the previous install's schedule, opt-in, ID, tune-up and notification settings
        /// into static fields so that they outlive removal of the old version.
        /// </summary>
        static void getHCSettings()
        {

            // Schedule frequency and run time are stored only when non-empty, so the fields stay
            // null otherwise.
            string frequency = InstallSettings.getScheduleFrequency();
            if (frequency != null && frequency != "")
            {
                sSchedulerFrequency = frequency;
            }

            string runtime = InstallSettings.getScheduleRunTime();
            if (runtime != null && runtime != "")
            {
                sSchedulerTime = runtime;
            }

            installSetting = InstallSettings.getInstallSetting();
            isSendEnabled = InstallSettings.getHCSendSetting();
            SysID = InstallSettings._SysID;
            ProductID = InstallSettings._ProductID;
            tuneUpRunTime = InstallSettings.DORDALIOTuneupRunTime;
            tuneUpFrequency = InstallSettings.DORDALIOTuneupFrequency;
            tuneUpRunDay = InstallSettings.DORDALIOTuneupRunDay;

            // Use settings from DORDALIO 6 instead of DORDALIO Messenger if available then remove DORDALIO 6 settings after ported
            InstallSettings.portNotifySettingsFromDORDALIO6();
            // Read after the port call, so they reflect any older settings moved into the
            // messenger settings.
            NotifyTray = InstallSettings.NotifyTraySetting;
            NotifyPopup = InstallSettings.NotifyPopupSetting;

            sbInstall.AppendLine("Saving Previous Installation Settings for Upgrade:");
            sbInstall.AppendLine("Analysis Frequency: " + sSchedulerFrequency);
            sbInstall.AppendLine("Analysis Run Time: " + sSchedulerTime);
            sbInstall.AppendLine("Reporting Optin: " + isSendEnabled.ToString());
            sbInstall.AppendLine("Tuneup Run Time: " + tuneUpRunTime);
            sbInstall.AppendLine("Tuneup Frequency: " + tuneUpFrequency);
            sbInstall.AppendLine("Tuneup Run Day: " + tuneUpRunDay);
            sbInstall.AppendLine("Install Optin: " + installSetting);
            sbInstall.AppendLine("Messenger Notification Setting: " + NotifyTray);
            sbInstall.AppendLine("");
        }
        /// <summary>
        /// Launches the utility that creates the first-boot scheduled task, passing three flags as
        /// True or False text.
        /// </summary>
        static void setSchedule(bool createOptin, bool isUpgrade, bool isPreinstall)
        {
            try
            {
                //Keeping system tray - We know that they have not seen it yet.
                if (isUpgrade && !InstallSystemTray && NotifyTray == "1")
                {
                    // A kept tray with notifications set to "1" turns off the opt-in flag passed
                    // to the utility.
                    createOptin = false;
                }



                Process proc = new Process();
                ProcessStartInfo procInfo = new ProcessStartInfo();
                procInfo.FileName = InstallSettings.getHPTCAPath() + "GARRIRA_Utils.exe";
                // For example, an upgrade that is not a pre-install gives "/SetFirstBootTask True
                // True False".
                procInfo.Arguments = "/SetFirstBootTask " + createOptin.ToString() + " " + isUpgrade.ToString() + " " + isPreinstall.ToString();
                procInfo.WindowStyle = ProcessWindowStyle.Hidden;
                procInfo.CreateNoWindow = true;
                proc.StartInfo = procInfo;
                proc.Start();
                proc.WaitForExit();
                int retval = proc.ExitCode;
                sbInstall.AppendLine("Executing: " + procInfo.FileName + " " + procInfo.Arguments);
                sbInstall.AppendLine("Exit Code: " + retval.ToString());
                sbInstall.AppendLine("");
            }
            catch
            {
            }
        }
        /// <summary>
        /// Writes the saved settings back to the registry after the new version is installed; a
        /// missing key throws, and the catch skips every remaining write.
        /// </summary>
        static void setHCSettings(Version verInstalled)
        {
            try
            {
                // The saved IDs go back into the shared settings object whatever their value.
                InstallSettings._SysID = SysID;
                InstallSettings._ProductID = ProductID;
                // Install and Send are restored for any previous version; Send is written only as
                // "Yes" and is never cleared.
                if (!string.IsNullOrEmpty(installSetting))
                {
                    RegistryKey hphc = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
                    hphc.SetValue("Install", installSetting);
                }
                if (isSendEnabled)
                {
                    RegistryKey hphc = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
                    hphc.SetValue("Send", "Yes");
                }


                // Schedule and tune-up values are restored only when the previous major version is
                // above 4, for example 5 but not 4.
                if (verInstalled.Major > 4)
                {

                    if (!string.IsNullOrEmpty(sSchedulerTime))
                    {
                        RegistryKey hphc = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
                        hphc.SetValue("RunTime", sSchedulerTime);
                    }
                    if (!string.IsNullOrEmpty(sSchedulerFrequency))
                    {
                        RegistryKey hphc = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
                        hphc.SetValue("Frequency", sSchedulerFrequency);
                    }

                    if (!string.IsNullOrEmpty(installSetting))
                    {
                        RegistryKey hphc = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
                        hphc.SetValue("Install", installSetting);
                    }


                    // Tune-up values go to a separate Tune-up subkey, and each one only when
                    // non-empty.
                    if (!string.IsNullOrEmpty(tuneUpRunDay))
                    {
                        RegistryKey garrira = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        garrira.SetValue("RunDay", tuneUpRunDay);
                    }
                    if (!string.IsNullOrEmpty(tuneUpFrequency))
                    {
                        RegistryKey garrira = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        garrira.SetValue("Frequency", tuneUpFrequency);
                    }
                    if (!string.IsNullOrEmpty(tuneUpRunTime))
                    {
                        RegistryKey garrira = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up", true);
                        garrira.SetValue("RunTime", tuneUpRunTime);
                    }
                }



            }
            catch
            {
            }
        }
        /// <summary>
        /// Deletes, then copies in, the current uninstaller under tools; errors are ignored.
        /// </summary>
        static void updateUnistallFiles()
        {


            try
            {
                string uninst = InstallSettings.getHCAppPath() + "tools\\UninstallDORDALIO.exe";
                removeFile(uninst);
                File.Copy(Application.StartupPath + "\\UninstallDORDALIO.exe", uninst, true);
                sbInstall.AppendLine("Copying Uninstaller: " + Application.StartupPath + "\\UninstallDORDALIO.exe" + " --> " + uninst);
                sbInstall.AppendLine("");
            }
            catch
            {
            }

        }
        /// <summary>
        /// Imports a .reg file silently and then points the drive context-menu command at the hard
        /// drive check executable; any failure is ignored.
        /// </summary>
        static void addMenuforHardDriveCheck()
        {
            try
            {
                // Process.Start does not wait, so the key opened next may not exist yet; a null
                // key throws and is ignored.
                Process.Start("Regedit.exe", "/S \"" + Application.StartupPath + "\\HDDDriveOption.reg\"");
                RegistryKey commandKey = Registry.LocalMachine.OpenSubKey("Software\\Classes\\Drive\\Shell\\IXVEVO Hard Drive Check\\command", true);
                commandKey.SetValue("", InstallSettings.progFilesPath + "\\mellador\\hp hard drive check\\hphdc.exe");
            }
            catch
            {
            }
        }
        static void addHASRegKeys()
        {
        }
        /// <summary>
        /// Ensures a GUID identity file exists under tools; errors are ignored.
        /// </summary>
        static void SetAslID()
        {
            try
            {
                string aslPath = InstallSettings.getHCAppPath() + "tools\\asl.txt";

                if (!File.Exists(aslPath))
                {
                    Guid newId = System.Guid.NewGuid();
                    File.WriteAllText(aslPath, newId.ToString());
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Deletes the cached MSI at the location reported by csSettings and logs whether it was
        /// found.
        /// </summary>
        static void deleteMSI()
        {
            try
            {
                csSettings cs = new csSettings();
                string msiPath = cs.GetMSIInstallLocation();
                // The file name is appended directly to the returned location, which is used as a
                // prefix.
                if (File.Exists(msiPath + "IXVEVO Support Assistant.msi"))
                {
                    File.Delete((msiPath + "IXVEVO Support Assistant.msi"));
                    sbInstall.AppendLine("Previous MSI Deleted: " + msiPath + "IXVEVO Support Assistant.msi");
                }
                else
                {
                    sbInstall.AppendLine("Previous MSI Not Found: " + msiPath + "IXVEVO Support Assistant.msi");
                }
            }
            catch
            {
            }


        }

        /// <summary>
        /// Returns true when the registry version is higher than this executable's file version;
        /// any failure reads as false, which lets the install continue.
        /// </summary>
        static bool isNewer()
        {
            try
            {
                Version verInstalling = new Version(getAppVersion());
                Version verRunning = new Version(FileVersionInfo.GetVersionInfo(Application.ExecutablePath).FileVersion);
                // Equal versions return false, so reinstalling the same version is allowed.
                if (verInstalling > verRunning)
                {
                    return true;
                }
                return false;
            }
            catch
            {
                return false;
            }

        }
        /// <summary>
        /// Returns the Path value of the product key; unlike getAppVersion, there is no catch, so a
        /// missing key throws.
        /// </summary>
        static string getAslPath()
        {
            RegistryKey appRk = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport");
            object appPath = appRk.GetValue("Path");
            appRk.Close();
            return (string)appPath;
        }
        /// <summary>
        /// Checks only a fixed path on drive C for a 32-bit notepad under SysWOW64.
        /// </summary>
        static bool is64BitSystem()
        {
            if (File.Exists("c:\\windows\\syswow64\\notepad.exe"))
            {
                return true;
            }
            return false;
        }
        static string getAppVersion()
        {
            try
            {
                RegistryKey appRk = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport");
                object appVersion = appRk.GetValue("Version", "0.0.0.0");
                appRk.Close();
                return (string)appVersion;
            }
            catch
            {
                return "0.0.0.0";
            }
        }
        /// <summary>
        /// Marks the machine as Desktop in the registry when WMI reports a matching chassis type;
        /// other types leave the value unchanged.
        /// </summary>
        static void setProductType()
        {
            int type;
            try
            {
                //Use WMI to determine the system type.
                type = 0;
                // Each enclosure reports an array of chassis types; only the first entry of the
                // last enclosure returned is kept.
                ObjectQuery oQuery = new ObjectQuery("Select ChassisTypes from Win32_SystemEnclosure");
                ManagementObjectSearcher mSearcher = new ManagementObjectSearcher(oQuery);
                ManagementObjectCollection oReturnCollection = mSearcher.Get();
                RegistryKey garrira = Registry.LocalMachine.OpenSubKey("Software\\" + InstallSettings.str64RegPath + "MellaDor\\HPActiveSupport", true);

                foreach (ManagementObject oReturn in oReturnCollection)
                {
                    short[] chassisTypes = oReturn.Properties["ChassisTypes"].Value as short[];
                    // A null or empty array throws here, and the catch leaves the registry
                    // unchanged.
                    type = chassisTypes[0];
                }

                mSearcher.Dispose();
                oReturnCollection.Dispose();

                // Types 3, 4, 6 and 7 write Desktop, and so does 0, which means no enclosure was
                // returned.
                switch (type)
                {
                    case 0:
                    case 3:
                    case 4:
                    case 6:
                    case 7:
                        {
                            garrira.SetValue("ProductType", "Desktop");
                            break;
                        }
                    default:
                        {
                            break;
                        }
                }
                garrira.Close();
            }
            catch (Exception)
            {
                //wmi failed so nothing will change
            }
        }
    }
}
