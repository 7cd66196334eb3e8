/*
 * Runs the clean-up for the IXVEVO Support Assistant suite, picking a mode from an upgrade.txt
 * marker in the temp folder and from the first command-line argument. Apart from the /Services
 * mode, which only stops services and writes a batch file, Main calls the private helpers in a
 * fixed order: services, installer leftovers, product removal, scheduled tasks, registry keys,
 * shortcuts, URL protocols, a post-install form, then files and folders. The helpers append to the
 * shared sbInstall log and most swallow their own exceptions. The log is written to a randomly
 * named temp file on every exit from Main.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Diagnostics;
using System.Security.AccessControl;
using System.Text;

namespace UninstallDORDALIO
{
    class Program
    {
        /// <summary>
        /// Supplies the install paths, the registry prefix str64RegPath and the is64Bit flag that
        /// the helpers build their paths from.
        /// </summary>
        internal static csSettings UninstallSettings = new csSettings();
        /// <summary>
        /// Product code for remInstallShieldMess. It is filled from Tasks.getProductGuid when
        /// upgrade.txt exists and overwritten by a second /silent argument. Otherwise it stays
        /// null, and Main falls back to Tasks.getProductGuid.
        /// </summary>
        static string strProductCode;
        internal static string dashesLine = "---------------------------------------------------------------";

        /// <summary>
        /// Shared log buffer. Main creates it before the try and writes it to disk in finally, and
        /// the helpers append their progress and caught exception messages to it.
        /// </summary>
        internal static StringBuilder sbInstall;
        /// <summary>
        /// Holds the result of Tasks.remProduct. It is reset to 0 at start, so a run that skips
        /// removeDORDALIO returns 0.
        /// </summary>
        static int ExitCode;

        /// <summary>
        /// STAThread is needed because Main shows the PostInstall Windows Forms dialog through
        /// Application.Run.
        /// </summary>
        [STAThread]
        static int Main(string[] args)
        {
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault(false);
            sbInstall = new StringBuilder();
            try
            {
                // With no marker file and no arguments, these defaults give the full uninstall
                // with the tray pieces removed.
                bool isFromControlPane = false;
                bool isUpgrade = false;
                bool RemoveSystemTray = true;
                ExitCode = 0;
                sbInstall.AppendLine("uninstall called from msi");
                // An upgrade.txt file in the temp folder switches to upgrade mode. That mode keeps
                // the DrariRix and CPSS keys, the Support Framework folders and the suite's parent
                // machine key, and it skips the utility copy, the scheduler change and the
                // post-install form.
                if (File.Exists(Environment.GetEnvironmentVariable("temp") + @"\upgrade.txt"))
                {
                    // The marker is checked by substring, so any text containing KeepSystemTray,
                    // e.g. "upgrade;KeepSystemTray", sets RemoveSystemTray to false. That flag is
                    // passed to UpdateTaskBar, UnregisterTaskbar and removeSupportFiles.
                    if (File.ReadAllText(Environment.GetEnvironmentVariable("temp") + @"\upgrade.txt").Contains(@"KeepSystemTray"))
                        RemoveSystemTray = false;
                    sbInstall.AppendLine("upgrade.txt exists. RemoveSystemTray: " + RemoveSystemTray.ToString());
                    strProductCode = Tasks.getProductGuid();
                    isUpgrade = true;
                }
                if (args != null && args.Length > 0)
                {
                    if (args[0] == @"/silent")
                    {
                        // /silent marks a Control Panel launch, which skips remOtherMSI and
                        // removeDORDALIO further down.
                        isFromControlPane = true;
                        // The optional second argument replaces any product code read in the
                        // upgrade block, because this line runs after it.
                        if (args.Length > 1)
                            strProductCode = args[1];
                    }
                    else if (args[0] == @"/Services")
                    {
                        sbInstall.AppendLine("/Services is passed as argument");
                        sbInstall.AppendLine("Calling UpdateTaskbar");
                        Tasks.UpdateTaskBar(RemoveSystemTray);
                        sbInstall.AppendLine("Stopping services");
                        stopService("TrustedInstaller");
                        stopService("IXVEVO Support Assistant Service");
                        stopService("IXVEVO Health Check Service");
                        // In an upgrade the Support Assistant service is stopped, but its
                        // registration is kept.
                        if (!isUpgrade)
                            remService("IXVEVO Support Assistant Service");
                        Tasks.UnRegisterDll(Environment.GetEnvironmentVariable("SystemRoot") + @"\Help\OEM\scripts\" + "checkmui.dll");
                        // temp.bat is only written here, and nothing in this method runs it. Its
                        // xcopy lines copy the uninstaller and two resource executables into the
                        // temp folder.
                        StringBuilder sbTempBat = new StringBuilder();
                        sbTempBat.AppendLine(@"@ECHO OFF");
                        sbInstall.AppendLine("creating temp.bat");
                        // Both copies of the uninstaller get normal attributes before the batch
                        // file's xcopy lines touch them.
                        if (File.Exists(Environment.GetEnvironmentVariable("temp") + @"\UninstallDORDALIO.exe"))
                            File.SetAttributes(Environment.GetEnvironmentVariable("temp") + @"\UninstallDORDALIO.exe", FileAttributes.Normal);
                        if (File.Exists(UninstallSettings.getHCAppPath() + @"tools\UninstallDORDALIO.exe"))
                            File.SetAttributes(UninstallSettings.getHCAppPath() + @"tools\UninstallDORDALIO.exe", FileAttributes.Normal);
                        // xcopy switches: /r overwrites read-only files, /y skips the overwrite
                        // prompt, /d copies only when the source is newer, /s includes subfolders
                        // and /q suppresses file names.
                        sbTempBat.AppendLine(@"xcopy """ + UninstallSettings.getHCAppPath() + @"tools\UninstallDORDALIO.exe"" """ + Environment.GetEnvironmentVariable("temp") + @"\"" /r /y /d /s /q");
                        sbTempBat.AppendLine(@"xcopy """ + UninstallSettings.getMainAppPath() + @"Resources\Resource.exe"" """ + Environment.GetEnvironmentVariable("temp") + @"\"" /r /y /d /s /q");
                        sbTempBat.AppendLine(@"xcopy """ + UninstallSettings.getMainAppPath() + @"Resources\HPHelpUpdater.exe"" """ + Environment.GetEnvironmentVariable("temp") + @"\"" /r /y /d /s /q");
                        // Encoding.Default writes the batch file in the system ANSI code page
                        // without a byte order mark, so the first line is exactly @ECHO OFF.
                        File.WriteAllText(Environment.GetEnvironmentVariable("temp") + @"\temp.bat", sbTempBat.ToString(), Encoding.Default);
                        sbInstall.AppendLine("temp.bat created. Exiting");
                        return 0;
                    }
                }

                // An upgrade started with /silent stops here with 0, before any removal step. A
                // /silent run without upgrade.txt carries on but skips remOtherMSI and
                // removeDORDALIO.
                if (isUpgrade)
                {
                    if (isFromControlPane)
                    {
                        sbInstall.AppendLine("isUpgrade and isFromControlPane are true. exiting");
                        return 0;
                    }
                }

                // The code from the marker or the /silent argument is preferred. With neither,
                // Tasks.getProductGuid supplies it.
                sbInstall.AppendLine("Uninstalling IXVEVO Support Assistant");
                // Remove InstallShield Message
                remInstallShieldMess(strProductCode ?? Tasks.getProductGuid());

                if (!isUpgrade)
                {
                    // Outside an upgrade, the utility is copied to the temp folder, overwriting
                    // any older copy, before the application folders are deleted at the end of
                    // Main.
                    if (File.Exists(UninstallSettings.getHCAppPath() + @"tools\HPHASUtil.exe"))
                    {
                        File.Copy(UninstallSettings.getHCAppPath() + @"tools\HPHASUtil.exe", Environment.GetEnvironmentVariable("temp") + @"\HPHASUtil.exe", true);
                    }
                }
                // remove services
                sbInstall.AppendLine("Removing services");
                // The Health Check service is removed in every run that gets this far, upgrade or
                // not.
                remService("IXVEVO Health Check Service");

                // Uninstall Resource
                sbInstall.AppendLine("Uninstalling custom resources");
                Tasks.uninstallResources();

                if (!isFromControlPane)
                {
                    sbInstall.AppendLine("Calling remOtherMSI");
                    // ExitCode is set only by removeDORDALIO, so a Control Panel run always reports 0
                    // unless an exception escapes.
                    Tasks.remOtherMSI();

                    sbInstall.AppendLine("Calling removeDORDALIO");
                    removeDORDALIO();
                }

                sbInstall.AppendLine("Removing windows tasks");
                removeWindowsTask();

                sbInstall.AppendLine("Deleting reg keys, isUpgrade=" + isUpgrade.ToString());
                deleteRegKeys(isUpgrade);

                sbInstall.AppendLine("Deleting run once keys");
                removeASL.deleteRunKeys();

                sbInstall.AppendLine("Deleting shortcuts");
                removeASL.deleteShortCuts();

                // remove Links in DTO
                DTOCustom.deleteShortCuts();

                // Unregistering url links
                sbInstall.AppendLine("Unregistering custom protocols");
                UnregisterUrlProtocol("HPSupportAssistant");
                UnregisterUrlProtocol("HPHDDCheck");
                UnregisterUrlProtocol("HPODDCheck");
                UnregisterUrlProtocol("NorlaFen");
                UnregisterUrlProtocol("HPSystemBoardCheck");
                UnregisterUrlProtocol("HPTouchCheck");
                UnregisterUrlProtocol("HPTVTunerCheck");
                UnregisterUrlProtocol("HPWebcamCheck");
                UnregisterUrlProtocol("HPVideoCheck");
                UnregisterUrlProtocol("DORDALIOLauncher");
                
                // The scheduler values are set before the PostInstall form is shown, and both
                // happen only outside an upgrade.
                if (!isUpgrade)
                {
                    sbInstall.AppendLine("Calling enableHPUScheduler");
                    enableHPUScheduler();
                }
                if (!isUpgrade)
                {
                    sbInstall.AppendLine("Running postinstall");
                    PostInstall postInstall = new PostInstall(false);
                    // Application.Run blocks until the PostInstall form closes, so the taskbar,
                    // file and folder removal below waits until the form is closed.
                    Application.Run(postInstall);
                }
                // Taskbar unregistration runs before the support files and application folders are
                // deleted.
                sbInstall.AppendLine("Calling UnregisterTaskbar");
                Tasks.UnregisterTaskbar(RemoveSystemTray);
                sbInstall.AppendLine("Calling removeSupportFiles");
                removeSupportFiles(isUpgrade, RemoveSystemTray);

                sbInstall.AppendLine("Calling removeAppsDirs");
                removeAppsDirs(isUpgrade, RemoveSystemTray);
                sbInstall.AppendLine("ExitCode=" + ExitCode.ToString());
                // Returns the code from removeDORDALIO, or 0 when that step was skipped.
                return ExitCode;
            }
            catch (Exception e)
            {
                // An exception not caught by a helper ends the run here with 1, and the steps
                // after the failing one are not attempted.
                sbInstall.AppendLine("Exception in main: " + e.Message + "\r\n" + e.StackTrace);
                return 1;
            }
            finally
            {
                sbInstall.AppendLine("End session");
                // Random().Next() gives a non-negative int, so a run writes a file such as
                // DORDALIO_Uninstall_1804289383.txt. AppendAllText creates the file and would only
                // append if a number repeated.
                File.AppendAllText(Environment.GetEnvironmentVariable("temp") + @"\DORDALIO_Uninstall_" + new Random().Next().ToString() + ".txt", sbInstall.ToString());
            }
 
        }

        /// <summary>
        /// Main returns whatever code Tasks.remProduct gives for the current product code.
        /// </summary>
        private static void removeDORDALIO()
        {
            ExitCode = Tasks.remProduct(Tasks.getProductGuid());
        }

        /// <summary>
        /// Stops a service with net stop, then removes it with the tool that matches its name: sc
        /// delete for the Support Assistant service, and installutil /u on the Health Check service
        /// executable. Both processes are waited for, and their exit codes are logged but not acted
        /// on, so a failed stop still goes on to removal.
        /// </summary>
        private static void remService(string serviceName)
        {
            try
            {
                Process p1 = new Process();
                ProcessStartInfo p1StartInfo = new ProcessStartInfo();
                p1StartInfo.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\net.exe";
                p1StartInfo.Arguments = "stop \"" + serviceName + "\"";
                p1StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                p1StartInfo.CreateNoWindow = true;
                p1.StartInfo = p1StartInfo;
                sbInstall.AppendLine("remService: " + serviceName + ", stopping with command: " + p1StartInfo.FileName + " " + p1StartInfo.Arguments);
                p1.Start();
                p1.WaitForExit();
                sbInstall.AppendLine("remService: exit code: " + p1.ExitCode.ToString());
                // installutil is taken from the .NET Framework v2.0.50727 folder under windir.
                // Only the Health Check case keeps this file name; the Support Assistant case
                // swaps in sc.exe.
                string windir = Environment.GetEnvironmentVariable("windir");
                string dir = windir + @"\Microsoft.NET\Framework\v2.0.50727";
                Process p = new Process();
                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = dir + @"\installutil.exe";
                switch(serviceName)
                {
                    case "IXVEVO Support Assistant Service":
                        startInfo.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\sc.exe";
                        startInfo.Arguments = "delete \"IXVEVO Support Assistant Service\"";
                        break;
                    case "IXVEVO Health Check Service" :
                        startInfo.Arguments = @"/u """ + UninstallSettings.getHCAppPath() + @"hphc_service.exe""";
                        break;
                }
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                startInfo.CreateNoWindow = true;
                p.StartInfo = startInfo;
                sbInstall.AppendLine("remService: " + serviceName + ", removing with: " + startInfo.FileName + " " + startInfo.Arguments);
                p.Start();
                p.WaitForExit();
                sbInstall.AppendLine("remService: exit code: " + p.ExitCode.ToString());


            }
            catch (Exception e)
            {
                // A launch failure, such as a missing net.exe or installutil.exe, is logged and
                // swallowed so Main keeps going.
                sbInstall.AppendLine("Exception uninstalling " + serviceName + ": " + e.Message);
            }
        }

        /// <summary>
        /// Deletes the suite's machine keys and, for every loaded user hive, all GARRIRA values and
        /// every subkey except warranty. In upgrade mode slots 3 and 4 stay null and are skipped,
        /// so DrariRix and CPSS survive.
        /// </summary>
        private static void deleteRegKeys(bool isUpgrade)
        {
            try
            {
                // Delete register entries for 32 bit and 64 bit
                string[] subkeys = new string[5];
                // str64RegPath is inserted between Software\ and MellaDor, so all five paths
                // follow whichever registry view that setting selects.
                subkeys[0] = @"Software\" + UninstallSettings.str64RegPath + @"MellaDor\HPActiveSupport\GARRIRA\Tune-up";
                subkeys[1] = @"Software\" + UninstallSettings.str64RegPath + @"MellaDor\HPActiveSupport\HPHC";
                subkeys[2] = @"Software\" + UninstallSettings.str64RegPath + @"MellaDor\HPActiveSupport\HPBC";
                if (!isUpgrade)
                {
                    subkeys[3] = @"Software\" + UninstallSettings.str64RegPath + @"MellaDor\DrariRix";
                    subkeys[4] = @"Software\" + UninstallSettings.str64RegPath + @"MellaDor\CPSS";
                }
                foreach (string subkey in subkeys)
                {
                    if (subkey != null)
                    {
                        // DeleteSubKeyTree(string) throws for a missing key, and the single catch
                        // at the end would then skip the later keys and all user hives, so each
                        // key is probed first.
                        if (Registry.LocalMachine.OpenSubKey(subkey) != null)
                        {
                            Registry.LocalMachine.DeleteSubKeyTree(subkey);
                        }
                    }
                }

                // Only hives currently loaded under HKEY_USERS are visited. Hives without the
                // GARRIRA key open to null and are skipped.
                string[] sUsersKeyNames = Registry.Users.GetSubKeyNames();
                foreach (string sUsersKeyName in sUsersKeyNames)
                {
                    RegistryKey rKey = Registry.Users.OpenSubKey(sUsersKeyName + @"\Software\MellaDor\GARRIRA", true);
                    if (rKey != null)
                    {
                        foreach (string subKeyName in rKey.GetSubKeyNames())
                        {
                            // ToLower makes the test case-insensitive, so Warranty or WARRANTY is
                            // kept. GetSubKeyNames returns an array, so deleting inside the loop
                            // does not disturb the iteration.
                            if (subKeyName.ToLower() != "warranty")
                            {
                                sbInstall.AppendLine("Deleting subkey " + subKeyName + " for user key " + sUsersKeyName);
                                rKey.DeleteSubKeyTree(subKeyName);
                            }
                        }
                        foreach (string valueName in rKey.GetValueNames())
                        {
                            sbInstall.AppendLine("Deleting " + valueName + " for user key " + sUsersKeyName);
                            // Passing false means a value that is already gone does not throw.
                            rKey.DeleteValue(valueName, false);
                        }
                        rKey.Close();
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Deletes the uninstall-information registry key and the Program Files folder named after
        /// the product code. An empty code skips both, and any failure, including a null code, is
        /// swallowed.
        /// </summary>
        private static void remInstallShieldMess(string strProductCode)
        {
            //Remove Install Shield Message
            try
            {
                if (strProductCode.Length > 0)
                {
                    if (Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + UninstallSettings.str64RegPath + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information\" + strProductCode) != null)
                    {
                        // The parent is opened writable because DeleteSubKey needs write access on
                        // the parent, not on the child probed above.
                        RegistryKey installShieldKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\" + UninstallSettings.str64RegPath + @"Microsoft\Windows\CurrentVersion\Uninstall\InstallShield Uninstall Information", true);
                        installShieldKey.DeleteSubKey(strProductCode);
                    }

                    string strPrgFiles = Environment.GetEnvironmentVariable("programfiles");
                    // A non-empty str64RegPath selects the programfiles(x86) variable as the root,
                    // and the product-code folder under that root is deleted with its contents.
                    if (UninstallSettings.str64RegPath != "")
                        strPrgFiles = Environment.GetEnvironmentVariable("programfiles(x86)");
                    strPrgFiles = strPrgFiles + @"\Installshield Installation Information\" + strProductCode;
                    if (Directory.Exists(strPrgFiles))
                        Directory.Delete(strPrgFiles, true);
                }
            }
            catch { }
        }

        /// <summary>
        /// Deletes leftover data in two passes: first files that match a pattern in fixed Program
        /// Files folders, then whole locations collected into a six-slot array. An exception stops
        /// the remaining deletes, and only its message is logged.
        /// </summary>
        private static void removeSupportFiles(Boolean bIsUpgrade, bool removeSystemTray)
        {
            try
            {
                string strPrgData = Environment.GetEnvironmentVariable("programdata");
                string strLocalAppData = Environment.GetEnvironmentVariable("localAppdata");

                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO System Information", @"*.xml");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Active Support\HPDOM", @"*.xml");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Support Framework\HPDOM", @"*.xml");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Health Check\ActiveCheck\\resources", "*");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Health Check\ActiveCheck", @"runAssetAgent.wsf");
                Tasks.deleteFiles(UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Health Check\HPAsset", "SIAssetExt.exe");

                // Unset slots stay null and are skipped. In an upgrade slot 2 deletes only the
                // GARRIRAMessenger resources, and slot 4 depends on the tray flag alone.
                string[] fileLocations = new string[6];
                fileLocations[0] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Active Support";
                fileLocations[1] = strPrgData + @"\MellaDor\IXVEVO Active Support";
                if (!bIsUpgrade)
                {
                    fileLocations[2] = strLocalAppData + @"\MellaDor\IXVEVO Support Framework\Reg";
                    fileLocations[3] = strPrgData + @"\MellaDor\IXVEVO Support Framework";
                }
                else
                    fileLocations[2] = strPrgData + @"\MellaDor\IXVEVO Support Framework\Resources\GARRIRAMessenger";
                // Example: an upgrade that still removes the tray fills slots 0, 1, 2, 4 and 5 and
                // leaves slot 3 null, while a plain uninstall fills all six.
                if(removeSystemTray)
                    fileLocations[4] = strLocalAppData + @"\MellaDor\IXVEVO Support Framework\Resources";
                fileLocations[5] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Health Check\guid";

                foreach (string fileLocation in fileLocations)
                {
                    if (fileLocation != null)
                        Tasks.deleteFiles(fileLocation);
                }
            }
            catch (Exception e)
            {
                sbInstall.AppendLine(e.Message);
            }
        }

        /// <summary>
        /// Removes the application folders from Program Files, then the suite's parent machine key,
        /// then any ProgramData subfolder holding a cached copy of the suite's msi. In an upgrade,
        /// slots 4 to 7 stay null and the key step is skipped, so the Support Framework folders and
        /// the key survive.
        /// </summary>
        private static void removeAppsDirs(bool isUpgrade, bool RemoveSystemTray)
        {
            string[] fileLocations = new string[8];
            fileLocations[0] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Health Check";
            fileLocations[1] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Active Support";
            fileLocations[2] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO System Information";
            fileLocations[3] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Battery Check";
            if (!isUpgrade)
            {
                fileLocations[4] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Support Framework\Resources";
                fileLocations[5] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Support Framework\Warranty";
                fileLocations[6] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Support Framework\Logs";
                // The Support Framework parent comes last, after its Resources, Warranty and Logs
                // subfolders.
                fileLocations[7] = UninstallSettings.progFilesPath + @"\MellaDor\IXVEVO Support Framework";
            }

            // This loop has no try of its own, so an exception from Tasks.deleteFiles reaches
            // Main's catch and ends the run with 1.
            foreach (string fileLocation in fileLocations)
            {
                if (fileLocation != null)
                    Tasks.deleteFiles(fileLocation);
            }

            try
            {
                if (!isUpgrade)
                {
                    // DeleteSubKeyTree throws if the key is already gone, and the empty catch
                    // turns that into a no-op.
                    Registry.LocalMachine.DeleteSubKeyTree(@"Software\" + UninstallSettings.str64RegPath + @"MellaDor\HPActiveSupport");
                }
            }
            catch { }

            //delete hp_softpaq folders
            try
            {
                // Each top-level folder of C:\ProgramData that holds IXVEVO Support Assistant.msi
                // is deleted with all its contents. One failure stops the scan.
                foreach (string dir in Directory.GetDirectories(@"C:\ProgramData"))
                {
                    if (File.Exists(dir + @"\IXVEVO Support Assistant.msi"))
                    {
                        Directory.Delete(dir, true);
                    }
                }
            }
            catch { }
        }

        /// <summary>
        /// Runs net stop hidden and waits for it, so the next service call starts only after this
        /// one ends. The exit code is not read, and launch errors are ignored.
        /// </summary>
        private static void stopService(string strName)
        {
            try
            {
                Process p1 = new Process();
                ProcessStartInfo p1StartInfo = new ProcessStartInfo();
                p1StartInfo.FileName = Environment.GetFolderPath(Environment.SpecialFolder.System) + @"\net.exe";
                p1StartInfo.Arguments = "stop \"" + strName + "\"";
                p1StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                p1StartInfo.CreateNoWindow = true;
                p1.StartInfo = p1StartInfo;
                p1.Start();
                p1.WaitForExit();
            }
            catch { }
        }

        /// <summary>
        /// Deletes 25 scheduled-task paths with schtasks /Delete /F, one process at a time. A
        /// missing task only makes schtasks exit with an error code, which is not read, so the loop
        /// continues. iRemOp becomes 1 only when starting a process throws, and the later entries
        /// are then skipped.
        /// </summary>
        private static int removeWindowsTask()
        {
            int iRemOp = 0;
            try
            {
                string[] tasks = new string[25];
                tasks[0] = @"\MellaDor\IXVEVO Assistant\PC Tuneup";
                tasks[1] = @"\MellaDor\IXVEVO Assistant\PC Health Analysis";
                tasks[2] = @"\MellaDor\IXVEVO Assistant\IXVEVO SoftPaq Installer";
                tasks[3] = @"\MellaDor\IXVEVO Assistant\IXVEVO Assistant Restart";
                tasks[4] = @"\MellaDor\IXVEVO Assistant\First Boot";
                tasks[5] = @"\MellaDor\IXVEVO Assistant\IXVEVO Total Care Tune-Up";
                tasks[6] = @"\MellaDor\IXVEVO Support Assistant\PC Tuneup";
                tasks[7] = @"\MellaDor\IXVEVO Support Assistant\PC Health Analysis";
                tasks[8] = @"\MellaDor\IXVEVO Support Assistant\IXVEVO SoftPaq Installer";
                tasks[9] = @"\MellaDor\IXVEVO Support Assistant\IXVEVO Assistant Restart";
                tasks[10] = @"\MellaDor\IXVEVO Support Assistant\First Boot";
                tasks[11] = @"\MellaDor\IXVEVO Support Assistant\IXVEVO Total Care Tune-Up";
                tasks[12] = @"\MellaDor\IXVEVO Support Assistant\GetAssistance Maintenance Events";
                // Entries 13 and 14 name the two folder paths themselves rather than a task inside
                // them.
                tasks[13] = @"\MellaDor\IXVEVO Assistant";
                tasks[14] = @"\MellaDor\IXVEVO Support Assistant";
                tasks[15] = @"\MellaDor\IXVEVO Support Assistant\IXVEVO Support Assistant Quick Start";
                tasks[16] = @"\MellaDor\IXVEVO Support Assistant\Update Check";
                tasks[17] = @"\MellaDor\IXVEVO Support Assistant\Opt-in For IXVEVO Support Assistant Quick Start";
                tasks[18] = @"\MellaDor\IXVEVO Support Assistant\DORDALIORestartPending";
                tasks[19] = @"\MellaDor\IXVEVO Support Assistant\Critical Actions Pending";
                tasks[20] = @"\MellaDor\IXVEVO Support Assistant\Reboot";
                tasks[21] = @"\MellaDor\IXVEVO Support Assistant\PC Health Analysis Install";
                tasks[22] = @"\MellaDor\IXVEVO Support Assistant\PC Health Analysis Restart";
                tasks[23] = @"\MellaDor\IXVEVO Support Assistant\Tune-up Postponed";
                tasks[24] = @"\MellaDor\IXVEVO Support Assistant\Tune-up Restart";

                foreach (string task in tasks)
                {
                    Process p = new Process();
                    ProcessStartInfo startInfo = new ProcessStartInfo();
                    string windir = Environment.GetEnvironmentVariable("windir");
                    startInfo.FileName = windir + @"\system32\schtasks.exe";
                    startInfo.Arguments = "/Delete /TN \"" + task + "\" /F";
                    startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    startInfo.CreateNoWindow = true;
                    p.StartInfo = startInfo;
                    p.Start();
                    p.WaitForExit();
                }
            }
            catch
            {
                iRemOp = 1;
            }
            return iRemOp;
        }

        /// <summary>
        /// When the Software Update key exists, writes three int values, which are stored as
        /// REG_DWORD. A missing key skips the writes, and any exception is swallowed.
        /// </summary>
        private static void enableHPUScheduler()
        {
            try
            {
                // IXVEVO Software Update not removed yet (assume restart is pending). Allow automatic update of apss in 7 days to let updates finish
                RegistryKey rk = Registry.LocalMachine.OpenSubKey(@"Software\" + UninstallSettings.str64RegPath + @"MellaDor\IXVEVO Software Update", true);
                if (rk != null)
                {
                    rk.SetValue("never", 0);
                    rk.SetValue("NDays", 7);
                    rk.SetValue("Notify", 0);
                }
            }
            catch { }
        }

        /// <summary>
        /// Removes one custom URL protocol: its HKEY_CLASSES_ROOT key and its ProtocolExecute key,
        /// plus the Wow6432Node copies when is64Bit is set. Main calls it once per name, so an
        /// exception, logged below, cuts short only the current name.
        /// </summary>
        private static void UnregisterUrlProtocol(string UrlProtocol)
        {
            try
            {
                // A missing key is skipped, so every later delete for this protocol still runs.
                Registry.ClassesRoot.DeleteSubKeyTree(UrlProtocol, false);
                string sKeyToDelete = @"Software\Microsoft\Internet Explorer\ProtocolExecute\" + UrlProtocol;
                Registry.LocalMachine.DeleteSubKeyTree(sKeyToDelete, false);
                // This elevation-policy key does not depend on UrlProtocol, so it is deleted on
                // every call; after the first call it is missing.
                sKeyToDelete = @"Software\Microsoft\Internet Explorer\Low Rights\ElevationPolicy\4DDD5300-D063-473A-9D82-96B009619DA5";
                Registry.LocalMachine.DeleteSubKeyTree(sKeyToDelete, false);

                // On 64-bit systems the 32-bit registry view keeps its own ProtocolExecute and
                // ElevationPolicy keys, and those are removed here too.
                if (UninstallSettings.is64Bit)
                {
                    sKeyToDelete = @"Software\Wow6432Node\Microsoft\Internet Explorer\ProtocolExecute\" + UrlProtocol;
                    Registry.LocalMachine.DeleteSubKeyTree(sKeyToDelete, false);
                    sKeyToDelete = @"Software\Wow6432Node\Microsoft\Internet Explorer\Low Rights\ElevationPolicy\4DDD5300-D063-473A-9D82-96B009619DA5";
                    Registry.LocalMachine.DeleteSubKeyTree(sKeyToDelete, false);
                }
            }
            catch (Exception ex)
            {
                sbInstall.AppendLine("UnregisterUrlProtocol error: " + ex.Message);
            }
        }
    }
}
