/*
 * Shows a modal progress dialog that runs one setup or removal task on a BackgroundWorker while a
 * timer animates the progress bar on the UI thread. The constructor picks a translated caption and
 * stores the chosen RunTasks value, the Load handler starts the timer and then the worker, DoWork
 * dispatches to one helper, and RunWorkerCompleted stops the timer and closes the form. Most
 * helpers launch an external process, wait for it, store its exit code in ExitCode and append what
 * ran to the shared Program.sbInstall log, catching their own exceptions. Only the InstallTaskBar
 * task hands a result back, as DialogResult Yes or No.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Windows.Forms;
using System.Management;
using System.Runtime.InteropServices;
using System.Diagnostics;
using Microsoft.Win32;



namespace InstallDORDALIO
{
    public partial class RemPrev : Form
    {
        #region Enums..

        /// <summary>
        /// Chooses which helper bgInstaller_DoWork runs; each dialog instance runs exactly one
        /// task. InstallHelpSupportPre also gets the faster 500 ms progress timer.
        /// </summary>
        internal enum RunTasks
        {
            InstallCeement,
            InstallHelpSupportPre,
            InstallHelpSupportPost,
            RemoveASL,
            RemoveDORDALIO40,
            RemoveALL,
            InstallACLM,
            InstallResources,
            RemoveStandAloneResources,
            InstallTaskBar
        }
        #endregion

        #region Member Variables..
        /// <summary>
        /// Exit code of the last process a helper waited on, for the caller to read after the
        /// dialog closes. It stays at the int default of 0 when no process ran, and for
        /// InstallResources the later runProductConfig call overwrites the value from
        /// installResources.
        /// </summary>
        public int ExitCode;
        private RunTasks _RunTasks;
        private BackgroundWorker bgInstaller;
        private bool isSilent = false;
        /// <summary>
        /// Read only by InstallTaskBar, where false forces the taskbar DLL to be registered again.
        /// </summary>
        private bool _IsUpgrade;
        /// <summary>
        /// A Windows Forms timer, so Tick fires on the UI thread; created in Load and stopped in
        /// RunWorkerCompleted.
        /// </summary>
        private Timer tim;
        #endregion

        #region Constructor..
        internal RemPrev(RunTasks runTasks, bool bIsSilent, bool isUpgrade)
        {
            InitializeComponent();
            isSilent = bIsSilent;
            _IsUpgrade = isUpgrade;
            // Silent mode minimises the form and keeps it off the taskbar; the task itself is the
            // same either way.
            if (bIsSilent)
            {
                this.Visible = false;
                this.WindowState = FormWindowState.Minimized;
                this.ShowInTaskbar = false;
            }
            // InstallHelpSupportPre shows the init caption, the three removal tasks share the
            // removing caption, and every other task shows the finishing caption.
            if (runTasks == RunTasks.InstallHelpSupportPre)
                lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_Init");
            else if (runTasks == RunTasks.RemoveASL)
                lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            else if (runTasks == RunTasks.RemoveALL)
                lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            else if (runTasks == RunTasks.RemoveStandAloneResources)
                lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_removing");
            else
                lblInstall.Text = Program.InstallSettings.getResourceTranslation("Instal_finishing");

            // Read later by Load and RunWorkerCompleted on the UI thread and by DoWork on the
            // worker thread; it is not changed after this point.
            this._RunTasks = runTasks;
        }
        #endregion

        #region Form Events

        private void RemPrev_Load(object sender, EventArgs e)
        {
            // Starting at 2 puts the bar in the lowest band of updateProgress, which adds 4 per
            // tick: 2, 6, 10 … 30 after seven ticks, about 21 seconds at the 3000 ms interval.
            progressBar1.Value = 2;
            progressBar1.Enabled = true;
            //Start Progress animation
            tim = new Timer();            
            // Only the pre-install help task animates quickly; all other tasks tick every three
            // seconds.
            if (_RunTasks == RunTasks.InstallHelpSupportPre)
                tim.Interval = 500;
            else 
                tim.Interval = 3000;
            
            tim.Tick += new EventHandler(tim_Tick);
            tim.Start();

            // Both handlers are attached before RunWorkerAsync so completion cannot be missed; the
            // worker starts after the timer so the animation runs for the whole task.
            bgInstaller = new BackgroundWorker();
            bgInstaller.DoWork += new DoWorkEventHandler(bgInstaller_DoWork);
            bgInstaller.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgInstaller_RunWorkerCompleted);
            bgInstaller.RunWorkerAsync();

        }

        /// <summary>
        /// Runs on the UI thread once DoWork returns. InstallTaskBar catches its own exceptions and
        /// returns a bool on every path, so e.Result holds a boolean when this cast runs.
        /// </summary>
        void bgInstaller_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            if (_RunTasks == RunTasks.InstallTaskBar)
            {
                if ((bool)e.Result)
                    this.DialogResult = DialogResult.Yes;
                else
                    this.DialogResult = DialogResult.No;
            }
            // The timer is stopped before closing so no later Tick calls Invoke on a form that is
            // being closed.
            tim.Stop();
            this.Close();
        }

        #endregion

        #region Helper Methods.
        /// <summary>
        /// Pre-install help step; all of its work is done by HelpAndSupport.CleanupHSC.
        /// </summary>
        private void doHPHASInstallTasks()
        {
            HelpAndSupport.CleanupHSC();
        }
        /// <summary>
        /// Runs on the worker thread, so helpers must not touch controls directly. Only the
        /// InstallTaskBar branch sets e.Result; other branches leave it null, which
        /// RunWorkerCompleted never reads for them.
        /// </summary>
        void bgInstaller_DoWork(object sender, DoWorkEventArgs e)
        {
            if (_RunTasks == RunTasks.InstallHelpSupportPre)
            {
                doHPHASInstallTasks();
            }
            else if (_RunTasks == RunTasks.InstallCeement)
            {
                installCeement();
            }
            else if (_RunTasks == RunTasks.InstallHelpSupportPost)
            {
                doHelpSupportInstallPOST();
            }
            else if (_RunTasks == RunTasks.RemoveASL)
            {
                removeASLProduct();
            }
            else if (_RunTasks == RunTasks.RemoveDORDALIO40)
            {
                removeDORDALIO40Product();
            }
            else if (_RunTasks == RunTasks.RemoveALL)
            {
                removeAllProduct();
            }
            else if (_RunTasks == RunTasks.InstallResources)
            {
                // Resource.exe runs first and ProductConfig.exe second; each checks for its own
                // file and catches its own errors, so a failure in the first does not stop the
                // second.
                installResources();
                runProductConfig();
            }
            else if (_RunTasks == RunTasks.RemoveStandAloneResources)
            {
                removeResources();
            }
            else if (_RunTasks == RunTasks.InstallACLM)
            {
                installACLM();
            }
            else if (_RunTasks == RunTasks.InstallTaskBar)
            {
                e.Result = InstallTaskBar();
            }
        }
        /// <summary>
        /// Registers checkmui.dll from %SystemRoot%\Help\OEM\scripts, then applies help settings
        /// that depend on the OS version; any failure is logged and the remaining steps are
        /// skipped.
        /// </summary>
        void doHelpSupportInstallPOST()
        {
            Program.sbInstall.AppendLine("In doHelpSupportInstallPOST");
            try
            {
                Program.insT.RegisterDll(Environment.GetEnvironmentVariable("SystemRoot") + @"\Help\OEM\scripts\checkmui.dll");                
                // Only a version string beginning with "6.2" takes the first branch; every other
                // version takes the second, and only that branch runs the help updater and sets
                // ExitCode.
                if (Environment.OSVersion.Version.ToString().StartsWith("6.2"))
                {
                    Program.sbInstall.AppendLine("Current system is Win8");
                    HelpAndSupport.SetHelpCustomzedKeyForWin8();
                }
                else
                {
                    Program.sbInstall.AppendLine("Current system is Win7");
                    HelpAndSupport.SetNewEscPageKeys();
                    ExitCode = HelpAndSupport.RunHelpUpdater(Program.InstallSettings.getResourcesPath());
                    Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in doHelpSupportInstallPOST: " + ex.Message);
            }
        }

        /// <summary>
        /// Each file in the resources Install folder holds one uninstall command line, which is run
        /// hidden and awaited in turn, so ExitCode ends up holding the result of the last file. An
        /// exception on any file ends the loop and the remaining files are not run.
        /// </summary>
        void removeResources()
        {
            try
            {
                string uninstallDir = Program.InstallSettings.getResourcesPath() + "\\Install";
                if (Directory.Exists(uninstallDir))
                {
                    DirectoryInfo d = new DirectoryInfo(uninstallDir);
                    foreach (FileInfo f in d.GetFiles())
                    {
                        Process uninstallProc = new Process();
                        string uninstString = File.ReadAllText(f.FullName);
                        string[] parsedUninstString = uninstString.Split('\"');
                        // A file with no double quote splits into one part and is skipped without
                        // being logged.
                        if (parsedUninstString.Length > 1)
                        {
                            uninstallProc.StartInfo.FileName = parsedUninstString[1];
                            if (parsedUninstString.Length > 2)
                            {
                                // The arguments are the original text after the closing quote of the
                                // path, so their spacing is kept.
                                uninstallProc.StartInfo.Arguments = uninstString.Substring(parsedUninstString[0].Length + parsedUninstString[1].Length + 2);
                            }
                            uninstallProc.StartInfo.CreateNoWindow = true;
                            uninstallProc.Start();
                            uninstallProc.WaitForExit();
                            ExitCode = uninstallProc.ExitCode;
                            Program.sbInstall.AppendLine("Executing: " + parsedUninstString[1] + " " + uninstallProc.StartInfo.Arguments);
                            Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                            Program.sbInstall.AppendLine("");
                        }
                    }
                }
                else
                {
                    Program.sbInstall.AppendLine("No Standalone resources were found in path: " + uninstallDir);
                    Program.sbInstall.AppendLine("");
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Runs UninstallDORDALIO.exe from %temp% and waits for it; if the file is missing, Start
        /// throws and only the error message is logged.
        /// </summary>
        void removeAllProduct()
        {
            try
            {
                Process uninstallProc = new Process();
                uninstallProc.StartInfo.FileName = Environment.GetEnvironmentVariable("temp") + @"\UninstallDORDALIO.exe";                
                uninstallProc.Start();
                uninstallProc.WaitForExit();
                ExitCode = uninstallProc.ExitCode;
                Program.sbInstall.AppendLine("Executing: " + Environment.GetEnvironmentVariable("temp") + @"\UninstallDORDALIO.exe");
                Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
            
        }

        /// <summary>
        /// Installs the MSI from %temp% quietly with a verbose log, copies the log text into
        /// sbInstall and deletes it, then writes a ServerName value under the HKLM key built from
        /// str64RegPath. A failure at any step skips everything after it, including the registry
        /// write.
        /// </summary>
        void installACLM()
        {
            try
            {
                Process installProc = new Process();
                ProcessStartInfo installStartInfo = new ProcessStartInfo();
                string windows = Environment.GetEnvironmentVariable("windir");
                string msiFilePath = Environment.GetEnvironmentVariable("temp") + "\\IXVEVO ActiveCheck Local Mode.msi";
                string logPath = Environment.GetEnvironmentVariable("temp");
                string logFilePath = logPath + @"\ACLM_MSI_";                
                // The random suffix keeps log names from different runs apart, for example
                // ACLM_MSI_123456.log.
                int randomValue = new Random().Next();
                logFilePath = logFilePath + randomValue.ToString() + ".log";
                installStartInfo.FileName = windows + @"\system32\msiexec.exe";
                // Produces: /i "<temp>\IXVEVO ActiveCheck Local Mode.msi" /qn /l*vx
                // "<temp>\ACLM_MSI_<n>.log", where /qn runs without UI and /l*vx writes the
                // verbose log read back below.
                installStartInfo.Arguments = "/i \"" + msiFilePath + "\" /qn /l*vx \"" + logFilePath + "\"";
                installStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                installStartInfo.CreateNoWindow = true;
                installProc.StartInfo = installStartInfo;
                Program.sbInstall.AppendLine("Executing: " + installStartInfo.FileName + " " + installStartInfo.Arguments);
                installProc.Start();
                installProc.WaitForExit();                
                ExitCode = installProc.ExitCode;
                Program.sbInstall.AppendLine(Program.dashesLine);
                Program.sbInstall.AppendLine(File.ReadAllText(logFilePath));
                Program.sbInstall.AppendLine(Program.dashesLine);
                File.Delete(logFilePath);
                Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                string serverName = "aclm.vendor.example";
                // The true argument opens the key writable, which SetValue needs.
                RegistryKey r = Registry.LocalMachine.OpenSubKey("Software\\" + Program.InstallSettings.str64RegPath + "MellaDor\\CPSS", true);
                r.SetValue("ServerName", serverName);
                Program.sbInstall.AppendLine("Set ACLM Server: " + serverName);
                Program.sbInstall.AppendLine("");
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Runs Resource.exe from the resources folder with its log path passed as
        /// /l"&lt;path&gt;", with no space before the quote. If the program is absent, nothing is
        /// logged and ExitCode is left as it was.
        /// </summary>
        void installResources()
        {
            try
            {
                string installPath = Program.InstallSettings.getResourcesPath() + @"\Resource.exe";                
                if (File.Exists(installPath))
                {
                    Process installProc = new Process();
                    ProcessStartInfo installStartInfo = new ProcessStartInfo();
                    string logFilePath = Environment.GetEnvironmentVariable("temp") + "\\Resource_";
                    int randomValue = new Random().Next();
                    logFilePath = logFilePath + randomValue.ToString() + ".log";

                    installStartInfo.FileName = installPath;
                    installStartInfo.Arguments = "/l\"" + logFilePath + "\"";
                    installStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    installStartInfo.CreateNoWindow = true;
                    installProc.StartInfo = installStartInfo;
                    Program.sbInstall.AppendLine("Executing: " + installPath + " " + installStartInfo.Arguments);
                    installProc.Start();
                    installProc.WaitForExit();                    
                    ExitCode = installProc.ExitCode;
                    Program.sbInstall.AppendLine(Program.dashesLine);
                    // The program may not create its log, so a note replaces the contents;
                    // File.Delete below does not throw when the file is missing.
                    Program.sbInstall.AppendLine(File.Exists(logFilePath) ? File.ReadAllText(logFilePath) : logFilePath + " does not exist!" );
                    Program.sbInstall.AppendLine(Program.dashesLine);
                    File.Delete(logFilePath);
                    Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                    Program.sbInstall.AppendLine("");
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Same run-and-collect-log pattern as installResources, applied to ProductConfig.exe and
        /// its own ProductConfig_&lt;n&gt;.log file.
        /// </summary>
        void runProductConfig()
        {
            try
            {
                string installPath = Program.InstallSettings.getResourcesPath() + @"\ProductConfig.exe";
                if (File.Exists(installPath))
                {
                    Process installProc = new Process();
                    ProcessStartInfo installStartInfo = new ProcessStartInfo();
                    string logFilePath = Environment.GetEnvironmentVariable("temp") + "\\ProductConfig_";
                    int randomValue = new Random().Next();
                    logFilePath = logFilePath + randomValue.ToString() + ".log";
                    installStartInfo.FileName = installPath;
                    installStartInfo.Arguments = "/l\"" + logFilePath + "\"";
                    installStartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    installStartInfo.CreateNoWindow = true;
                    installProc.StartInfo = installStartInfo;
                    Program.sbInstall.AppendLine("Executing: " + installPath + " " + installStartInfo.Arguments);
                    installProc.Start();
                    installProc.WaitForExit();                    
                    ExitCode = installProc.ExitCode;
                    Program.sbInstall.AppendLine(Program.dashesLine);
                    Program.sbInstall.AppendLine(File.Exists(logFilePath) ? File.ReadAllText(logFilePath) : logFilePath + " does not exist!");
                    Program.sbInstall.AppendLine(Program.dashesLine);
                    File.Delete(logFilePath);
                    Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                    Program.sbInstall.AppendLine("");
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
        }

        /// <summary>
        /// Returns false only when moving the DLL fails or another exception is thrown, which makes
        /// the dialog end with DialogResult.No; every other path returns true.
        /// </summary>
        bool InstallTaskBar()
        {
            try
            {
                if (Program.InstallSystemTray)
                {
                    bool DORDALIOTaskBarUpgrade = false;
                    // Registration is redone when VersionUpgrading is below 6 or when this is not
                    // an upgrade. With VersionUpgrading 7 and _IsUpgrade true nothing is done and
                    // true is returned without a log entry.
                    if (Program.VersionUpgrading < 6)
                    {
                        DORDALIOTaskBarUpgrade = true;
                    }
                    else if (!_IsUpgrade)
                    {
                        DORDALIOTaskBarUpgrade = true;
                    }
                    
                    if (DORDALIOTaskBarUpgrade)
                    {
                        string upgradeFile = Program.InstallSettings.getResourcesPath() + "\\GARRIRAMessenger\\GARRIRATaskbar.dll";
                        string downgradeFile = Program.InstallSettings.getResourcesPath() + "\\GARRIRATaskbar.dll";
                        // A DLL left at the resources root replaces the one in the
                        // GARRIRAMessenger subfolder. The target is deleted first because
                        // File.Move throws when the destination exists.
                        if (File.Exists(downgradeFile))
                        {
                            try
                            {
                                File.Delete(upgradeFile);
                                File.Move(downgradeFile, upgradeFile);
                            }
                            catch (Exception e)
                            {
                                Program.sbInstall.AppendLine(e.ToString());
                                Program.sbInstall.AppendLine("System Tray DLL is in use. Could be from recent uninstall. Will request that taskbar gets installed after reboot. Returning 3010.");
                                Program.sbInstall.AppendLine("");
                                return false;
                            }
                        }
                        // Registers the subfolder copy whether or not it was just replaced; this
                        // uses a new installTasks instance, whereas doHelpSupportInstallPOST uses
                        // Program.insT.
                        installTasks tasks = new installTasks();
                        tasks.RegisterDll(upgradeFile);
                    }
                }
                else
                {
                    // Reached only when Program.InstallSystemTray is false.
                    Program.sbInstall.AppendLine("System Tray was not upgraded. Same version");
                    Program.sbInstall.AppendLine("");
                }
                return true;
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
                return false;
            }
        }

        /// <summary>
        /// Uninstalls by product GUID with msiexec in quiet mode, resolved by name rather than a
        /// full path; the log line records the arguments only.
        /// </summary>
        void removeDORDALIO40Product()
        {
            try
            {
                Process uninstallProc = new Process();
                uninstallProc.StartInfo.FileName = @"msiexec";
                string szArgs = "/x " + Program.InstallSettings.ProductGuid + " /qn";
                uninstallProc.StartInfo.Arguments = szArgs;
                uninstallProc.Start();
                uninstallProc.WaitForExit();
                ExitCode = uninstallProc.ExitCode;
                Program.sbInstall.AppendLine("Executing: " + @"/x " + Program.InstallSettings.ProductGuid + " /qn");
                Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }
            
        }

        /// <summary>
        /// Any exception from csRemASL.removeASL is discarded without a log entry, so this task
        /// never changes ExitCode.
        /// </summary>
        void removeASLProduct()
        {
            try
            {                
                csRemASL.removeASL();
            }
            catch
            {
            }
        }
        
        
        /// <summary>
        /// Runs install.cmd hidden, with %temp%\Ceement as the working directory so that relative
        /// paths inside the script resolve to that folder. mui is always true, so the block always
        /// runs.
        /// </summary>
        void installCeement()
        {
            try
            {
                Boolean mui = true;
                if (mui)
                {
                    Process installProc = new Process();
                    installProc.StartInfo.WorkingDirectory = Environment.GetEnvironmentVariable("temp") + "\\Ceement";
                    installProc.StartInfo.FileName = Environment.GetEnvironmentVariable("temp") + "\\Ceement\\install.cmd";
                    installProc.StartInfo.CreateNoWindow = true;
                    installProc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
                    installProc.Start();
                    installProc.WaitForExit();                    
                    ExitCode = installProc.ExitCode;
                    Program.sbInstall.AppendLine("Executing: " + Environment.GetEnvironmentVariable("temp") + "\\Ceement\\install.cmd");
                    Program.sbInstall.AppendLine("Exit Code: " + ExitCode.ToString());
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
            }


        }
        #endregion        

        #region Progress bar control
        /// <summary>
        /// Signature for the Invoke call in tim_Tick.
        /// </summary>
        delegate void UpdateProgress();
        private void tim_Tick(object sender, EventArgs e)
        {
            UpdateProgress p = new UpdateProgress(updateProgress);            
            // Invoke runs updateProgress synchronously on the form's UI thread before Tick
            // returns.
            this.Invoke(p);
        }
        /// <summary>
        /// Moves the bar in bands that slow as it fills: +4 below 30, +3 from 30 to 59, +2 from 60
        /// to 89, +1 from 90 to 99. At 100 it resets to 30 and the same tick adds 3, so 99 goes to
        /// 100 and the next tick shows 33.
        /// </summary>
        void updateProgress()
        {
            try
            {
                if (progressBar1.Value < 101)
                {
                    if (progressBar1.Value > 99)
                        progressBar1.Value = 30;
                    // The checks run in order on the updated value, so a bar at 88 gains 2 to
                    // reach 90 and stops there for that tick, while 89 skips this test and gains 2
                    // to reach 91.
                    if (progressBar1.Value > 89 && progressBar1.Value < 100)
                        progressBar1.Value += 1;
                    if (progressBar1.Value < 90 && progressBar1.Value > 59)
                        progressBar1.Value += 2;
                    else if (progressBar1.Value < 60 && progressBar1.Value > 29)
                        progressBar1.Value += 3;
                    else if (progressBar1.Value < 30)
                        progressBar1.Value += 4;
                }
            }
            catch
            {
                // If any assignment throws, the bar restarts from 20 and keeps animating.
                progressBar1.Value = 20;
            }
        }
        #endregion
        
    }
}
