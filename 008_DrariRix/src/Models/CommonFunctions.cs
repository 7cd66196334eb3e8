/*
 * Backs an updater that finds, downloads, verifies, installs and records update packages for this
 * machine. Registry helpers read and write values under HKLM\SOFTWARE, adding Wow6432Node when
 * is64BitSystem finds the SysWOW64 folder, and supply the server host, the PLID and the opt-in
 * levels. BuildDetectionStringArray turns HPSFdetect.xml into a flat array of five strings per
 * item, and DownloadPatchFiles, VerifyAndMovePatchCabs and LaunchPatches walk that array in turn:
 * download to TEMP, signature check, copy into the Updater7 folder, extract, then run hidden with
 * a 40-minute limit. Each outcome goes through CheckAndReportObjectResult and is counted per GUID
 * in HPSFupdate.xml, where an Attempts value of 5 stops further retries.
 * Application.Current.Properties["IssueResult"] carries the latest outcome string from the launch
 * helpers to the report.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Reflection;
using System.Runtime.InteropServices;
using System.Text;
using System.Windows;
using System.Xml;
using FixableIssues;
using IXVEVO.SupportFramework.Communicator;
using IXVEVO.SupportFramework.GARRIRAReporting;
using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.Common.Security;
using IXVEVO.SupportFramework.UI;
using IXVEVO.SupportFramework.Utilities;
using Microsoft.Win32;
using NETWORKLIST;

namespace DrariRix.Models
{
    /// <summary>
    /// Each instance has its own LogWriter, csSettings and download-stream fields. The static
    /// fields hold environment paths that are expanded once, when the type is first used. Nothing
    /// in the class takes a lock, so calls to downloadFile on one instance must not overlap,
    /// because they share the stream fields.
    /// </summary>
    internal class CommonFunctions
    {
        /// <summary>
        /// Folder that holds CIP.ini, which getCIPData reads and synchCIPwithCeement rewrites.
        /// Unlike the fields below, it reads the variable directly instead of expanding a %name%
        /// pattern.
        /// </summary>
        private static string optinPath = Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\HP Ceement";
        /// <summary>
        /// ExpandEnvironmentVariables leaves an unknown %name% in the text unchanged. On a machine
        /// without the variable these fields keep the literal pattern, and later File.Exists checks
        /// on them simply return false.
        /// </summary>
        private static string windir = Environment.ExpandEnvironmentVariables("%windir%");
        private static string tempdir = Environment.ExpandEnvironmentVariables("%temp%");
        private static string programdatadir = Environment.ExpandEnvironmentVariables("%programdata%");
        private static string programfilesdir = Environment.ExpandEnvironmentVariables("%PROGRAMFILES%");
        /// <summary>
        /// Despite its suffix, this holds the x86 Program Files folder. launchCabarc switches to it
        /// on 64-bit systems to find unzip.exe and uses programfilesdir on 32-bit ones.
        /// </summary>
        private static string programfilesdir64 = Environment.ExpandEnvironmentVariables("%PROGRAMFILES(X86)%");
        /// <summary>
        /// Base folder for every working file: HPSFdetect.xml, HPSFupdate.xml, update.xml, copied
        /// packages and extracted setups. It ends in a backslash and callers append names directly,
        /// e.g. strDrariRixPath + "HPSFupdate.xml". The two cab helpers trim that backslash where
        /// they need a bare folder, so removing it would break every join.
        /// </summary>
        private string strDrariRixPath = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\";
        private LogWriter LogWrite = new LogWriter();
        /// <summary>
        /// Only callDORDALIOReboot uses this instance, for getMainAppPath. Every other csSettings
        /// call in the class goes through static members.
        /// </summary>
        private csSettings SFSettings = new csSettings();
        /// <summary>
        /// Download state is kept in fields rather than locals so that downloadFile's finally block
        /// can close whatever was opened before a failure. The fields stay set after the call
        /// returns, and the null checks matter only until the first download assigns them.
        /// </summary>
        private HttpWebRequest reqFTP;
        private FileStream outputStream;
        private HttpWebResponse response;
        private Stream ftpStream;
        public string FTPLocation;
        private string SoftPaq;
        private long iFileSize;
        /// <summary>
        /// Static, so every instance writes the same value. UpdateProgress is the only code here
        /// that assigns it.
        /// </summary>
        private static int PercentProgress;

        //Make registry writings.
        internal int SoftwareRegistryWriter(string strRegKeyPath, object objRegKeyValue)
        {
            // Splits strRegKeyPath at its last backslash: the part before it becomes a subkey of
            // HKLM\SOFTWARE and the part after it becomes the value name. Example:
            // "MellaDor\DrariRix\OptinStatusBackup" on a 64-bit system writes value
            // OptinStatusBackup under SOFTWARE\Wow6432Node\MellaDor\DrariRix. Returns 0 after the
            // write and 1 on any exception, with the reason recorded only in the log.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Entering method.");
                string wow = "";
                string strRegKeyValueName = "";
                string strKey = "";

                if (is64BitSystem())
                {
                    LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): 64 bit detected.  Wow6432Node set.");
                    // The trailing backslash lets this join straight onto the caller's path. On
                    // 32-bit systems wow stays empty, leaving SOFTWARE\ followed directly by the
                    // path.
                    wow = "Wow6432Node\\";
                }

                // A path with no backslash gives LastIndexOf -1, and Substring(0, -1) throws. A
                // bare value name is therefore rejected with return 1 and nothing is written.
                strKey = "SOFTWARE\\" + wow + strRegKeyPath.Substring(0, strRegKeyPath.LastIndexOf("\\"));
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): strKey = " + strKey);
                // ToString runs before any registry access, so a null value throws here and the
                // method returns 1 without creating the key.
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): objRegKeyValue = " + objRegKeyValue.ToString());

                strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);

                // CreateSubKey opens the key or creates every missing level of it. Without write
                // access to HKLM it throws, and the catch returns 1.
                var key = Registry.LocalMachine.CreateSubKey(strKey);
                // SetValue picks the registry type from the object's runtime type: a string is
                // stored as text and an int as a DWORD. The getUpdate* methods pass strings.
                key.SetValue(strRegKeyValueName, objRegKeyValue);
                key.Close();
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Exiting method.");
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().SoftwareRegistryWriter(): Catch statement. Error = " + ex.Message);
                return 1;
            }
        } //RegistryWriter Method

        //This method checks RegKey values.  If a value is detected it value is returned else the method returns empty results.
        internal string RegistryReaderSoftware(string strRegKeyPath)
        {
            // Uses the same path split as SoftwareRegistryWriter. Here wow carries a leading
            // backslash and the separator is added after it, which gives the same
            // SOFTWARE\Wow6432Node\<path> layout. Every failure collapses to "": a missing key, a
            // missing value, denied access or a path with no backslash. Callers therefore cannot
            // tell an empty stored value from an absent one, and they treat "" as not set.
            string wow = "";
            try
            {
                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Entering method.");
                if (is64BitSystem())
                {
                    wow = "\\Wow6432Node";
                    LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): 64-bit system detected.  Wow6432Node set.");
                }

                string strKey = "";
                string results;
                string strRegKeyValueName;

                strKey = @"SOFTWARE" + wow + "\\" + strRegKeyPath.Substring(0, strRegKeyPath.LastIndexOf("\\"));
                strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);

                // The key is opened writable even though only a read follows. A process without
                // write access to this key gets an exception here, which the catch turns into "".
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@strKey, true);
                if (key == null)
                {
                    LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Registry Key " + strKey + " not found. Value set to \"\"");
                    return "";
                }
                // GetValue returns null for a missing value name, and ToString on null throws,
                // which the catch turns into "". A number stored as a DWORD comes back as its
                // decimal text, e.g. 2 becomes "2".
                results = key.GetValue(strRegKeyValueName).ToString();
                key.Close();

                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): Registry Key found. Value = " + results);
                return results;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().RegistryReaderSoftware(): catch statement Error = " + ex.Message);
                return "";
            }
        } //GetRegKeyValue Method.

        //This method sees if an internet connection exists.
        internal bool checkInternet()
        {
            // Asks the Windows Network List Manager COM object whether any connection reports
            // Internet connectivity. Any COM failure, such as the class not being registered,
            // returns false, so callers treat an unknown state as offline. The log lines use the
            // isInternetConnected name, so entries from this method and the next one look the
            // same.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Entering method.");
                bool isNetConnected = false;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected initialized to false.");
                NetworkListManager nlm = new NetworkListManager();
                isNetConnected = nlm.IsConnectedToInternet;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected = " + isNetConnected.ToString());

                return isNetConnected;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Catch statement: ex = " + ex.Message);
                return false;
            }
        }

        //This method sees if an internet connection exists.
        internal bool isInternetConnected()
        {
            // Same Network List Manager check as checkInternet. Returns false on any failure.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Entering method.");
                bool isNetConnected = false;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected initialized to false.");
                NetworkListManager nlm = new NetworkListManager();
                isNetConnected = nlm.IsConnectedToInternet;
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): isNetConnected = " + isNetConnected.ToString());
                return isNetConnected;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().isInternetConnected(): Catch statement: e = " + ex.Message);
                return false;
            }
        }//isInternetConnected Method

        //Method returns GARRIRA/DORDALIO version.
        internal string GetDORDALIOVersion()
        {
            // Reads value Version under SOFTWARE\[Wow6432Node\]MellaDor\HPActiveSupport. Returns
            // "" when the value is absent or cannot be read.
            return RegistryReaderSoftware("MellaDor\\HPActiveSupport\\Version");
        }//GetDORDALIOVersion Method

        //This method verifies the trust of the input EXE's.
        internal int verifyHPSignature(string fileName)
        {
            // Returns 0 only when both stages pass: WinTrust.VerifyEmbeddedSignature must accept
            // the file, and the signer certificate's subject must contain the expected
            // organization line. Every other outcome returns 1. Only CryptographicException is
            // caught here, so other exception types reach the caller. Every caller in this class
            // wraps the call in its own try.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Entering method.");
                // A false result stops here, before any certificate is read. The subject check
                // below runs only for files whose embedded signature has already been verified.
                if (WinTrust.VerifyEmbeddedSignature(fileName) == false)
                {
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Certificate not valid. Exiting method.");
                    return 1;
                }

                // CreateFromSignedFile takes the signer certificate out of the file's Authenticode
                // signature and throws CryptographicException when there is none. The result is
                // wrapped in X509Certificate2 to get its SubjectName property.
                System.Security.Cryptography.X509Certificates.X509Certificate2 xcert =
                    new System.Security.Cryptography.X509Certificates.X509Certificate2(
                    System.Security.Cryptography.X509Certificates
                    .X509Certificate.CreateFromSignedFile(fileName));
                //One subject field per line: the organization must be the company itself.
                string[] certificateHolder = xcert.SubjectName.Decode(System.Security.Cryptography.X509Certificates.X500DistinguishedNameFlags.UseNewLines).Split('\r', '\n');
                // With UseNewLines each relative distinguished name is on its own line. Splitting
                // on both CR and LF gives one field per name, plus empty strings that never match.
                // Each field is lowercased before an exact comparison, so a differently cased
                // organization line still passes. Any extra text on that line, such as a suffix or
                // a space after the equals sign, fails the check.
                if (Array.Exists(certificateHolder, field => field.ToLower() == "o=velvito-packard"))
                {
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Wintrust verification passed. Exiting method.");
                    return 0;
                }
                else
                {//HP Certificate inconsistant: Return fail.
                    LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Not an HP signature. Exiting method.");
                    return 1;
                }
            }
            catch (System.Security.Cryptography.CryptographicException e)
            {
                LogWrite.addEntry("App().CommonFunctions().verifyHPSignature(): Catch statement: " + e.Message);
                return 1;
            }
        }//verifyHPSignature Method

        //This method launches a SoftPAQ.
        internal int launchSP(string sFile, string args)
        {
            // Runs a package only after the file exists and verifyHPSignature returns 0, then
            // waits at most 2,400,000 ms, which is 40 minutes. Returns the process exit code, 12
            // on timeout, 98902 when the signature check fails, 98903 for a missing file and 1 on
            // an exception. A package that itself exits with 12 or 1 cannot be told apart from
            // those cases. Every outcome except the exception also writes IssueResult.
            string logMessage;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchSP(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchSP(): Launch path = " + sFile);
                if (File.Exists(sFile))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): Preparing EXE signature verification.");
                    int hpSigVerified = verifyHPSignature(sFile);
                    if (hpSigVerified == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE signature verified.");
                        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                        System.Diagnostics.Process exe = new System.Diagnostics.Process();
                        info.FileName = sFile;
                        // The fixed switches are joined to args with no space, so args must begin
                        // with a space. LaunchPatches passes "", which gives exactly -s -a -s; "
                        // /x" would give -s -a -s /x.
                        info.Arguments = "-s -a -s" + args;
                        // Hidden window style plus CreateNoWindow keep both GUI and console
                        // packages out of sight while the caller waits.
                        info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                        info.CreateNoWindow = true;
                        exe.StartInfo = info;
                        LogWrite.addEntry("App().CommonFunctions().launchSP(): Arguments = " + info.Arguments);
                        exe.Start();
                        // WaitForExit with a timeout returns false while the process is still
                        // running. The package is not stopped, so it may keep installing after
                        // this method has reported a timeout.
                        bool isDone = exe.WaitForExit(2400000);
                        if (isDone)
                        {
                            // The exit code is stored as text for CheckAndReportObjectResult.
                            // LaunchPatches overwrites IssueResult after this method returns, so
                            // on that path the value set here is replaced before any report reads
                            // it.
                            Application.Current.Properties["IssueResult"] = exe.ExitCode.ToString();
                            int intNum = exe.ExitCode;
                            logMessage = "App().CommonFunctions().launchSP(): Patch Install finished. Return code = " + intNum;
                            LogWrite.addEntry(logMessage);
                            return intNum;
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().launchSP(): SoftPAQ Install Timeout. Return code = 12");
                            Application.Current.Properties["IssueResult"] = "InstallTimeout";
                            return 12;
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE signature verification failed.  Exiting method.");
                        Application.Current.Properties["IssueResult"] = "HPSignatureVerificationFailed";
                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchSP(): EXE not found. Exiting method.");
                    Application.Current.Properties["IssueResult"] = "PatchFileNotFound";
                    return 98903;
                }
            }
            catch (Exception e)
            {
                logMessage = "App().CommonFunctions().launchSP(): Catch statement: " + e.Message;
                LogWrite.addEntry(logMessage);
                return 1;
            }
        }//LaunchSP method

        //This method installs the patch according to the input SwitchesToPass and InstallFile.
        internal int launchEXE(string sFile, string args)
        {
            // Same flow and return codes as launchSP, with two differences: args are passed
            // unchanged, and a process that finishes leaves IssueResult alone. A timeout sets
            // IssueResult to "FailTimeout". CheckAndReportObjectResult has no branch for that
            // string, so in a report it would fall to the default code 15 with FailTimeout as the
            // description.
            string logMessage;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchEXE(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchEXE(): Launch path = " + sFile);
                if (File.Exists(sFile))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): Preparing EXE signature verification.");
                    int hpSigVerified = verifyHPSignature(sFile);
                    if (hpSigVerified == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE signature verified.");
                        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                        System.Diagnostics.Process exe = new System.Diagnostics.Process();
                        info.FileName = sFile;
                        info.Arguments = args;
                        info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                        info.CreateNoWindow = true;
                        exe.StartInfo = info;
                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): Arguments = " + info.Arguments);
                        exe.Start();
                        // Same 40-minute limit as launchSP. ReconfirmObjects also runs
                        // HPSFdetect.exe through this method, so a stalled detector holds up the
                        // install loop for up to that long.
                        bool isDone = exe.WaitForExit(2400000);
                        if (isDone)
                        {
                            int intNum = exe.ExitCode;
                            logMessage = "App().CommonFunctions().launchEXE(): Patch Install finished. Return code = " + intNum;
                            LogWrite.addEntry(logMessage);
                            return intNum;
                        }
                        else
                        {
                            LogWrite.addEntry("App().CommonFunctions().launchEXE(): Patch timed out. Return code = 12");
                            Application.Current.Properties["IssueResult"] = "FailTimeout";
                            return 12;
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE signature verification failed.  Exiting method.");
                        Application.Current.Properties["IssueResult"] = "HPSignatureVerificationFailed";
                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchEXE(): EXE not found. Exiting method.");
                    Application.Current.Properties["IssueResult"] = "PatchFileNotFound";
                    return 98903;
                }
            }
            catch (Exception e)
            {
                logMessage = "App().CommonFunctions().launchEXE(): Error occurred e = " + e.Message.ToString();
                LogWrite.addEntry(logMessage);
                return 1;
            }
        }//launchEXE method

        /// <summary>
        /// This method launches the WaitWindow.exe file.
        /// </summary>
        internal int launchWaitWindowEXE()
        {
            // Starts WaitWindow.exe from the Updater7 folder after the same existence and
            // signature checks as the other launchers, and returns immediately without waiting.
            // Returns 0, 98902, 98903 or 1, and never sets IssueResult. The
            // killProcess("WaitWindow.exe", true) calls in CheckSilenceAndOptinForPatchInstall and
            // ScheduledTaskNoPriorityActions are what close it again.
            string logMessage;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Entering method.");
                string waitWindowPath = strDrariRixPath + "WaitWindow.exe";
                LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Launch path = " + waitWindowPath);
                if (File.Exists(waitWindowPath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Launch path exists.");
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Preparing EXE signature verification.");
                    int hpSigVerified = verifyHPSignature(waitWindowPath);
                    if (hpSigVerified == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE signature verified.");
                        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                        System.Diagnostics.Process exe = new System.Diagnostics.Process();
                        // No window style is set, so the process opens with the default style,
                        // unlike the hidden installers. Arguments stays empty, which is why the
                        // log line below shows nothing after the equals sign.
                        info.FileName = waitWindowPath;
                        exe.StartInfo = info;
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): Arguments = " + info.Arguments);
                        exe.Start();
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE launched.  Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE signature verification failed.  Exiting method.");
                        return 98902;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchWaitWindowEXE(): EXE not found. Exiting method.");
                    return 98903;
                }

            }
            catch (Exception e)
            {
                logMessage = "App().CommonFunctions().launchWaitWindowEXE(): Error occurred e = " + e.Message.ToString();
                LogWrite.addEntry(logMessage);
                return 1;
            }
        }

        //This method terminates a process by name and by force is desired.
        internal bool killProcess(string sName, bool forcefully)
        {
            // Hands the work to taskkill by image name. forcefully adds /T, which also ends child
            // processes, and /F, which terminates without a close request. taskkill's own exit
            // code is never read, so true only means taskkill started and finished, including when
            // no process matched. The name is not quoted, so it must contain no spaces.
            try
            {
                var process = new System.Diagnostics.Process();
                process.StartInfo.FileName = "taskkill";
                string sArgs = "/IM " + sName;
                if (forcefully == true)
                {
                    sArgs += " /T /F";
                }
                process.StartInfo.Arguments = sArgs;
                process.StartInfo.CreateNoWindow = true;
                process.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                process.Start();
                // WaitForExit without a timeout blocks until taskkill ends, so the kill attempt is
                // over when this method returns.
                process.WaitForExit();
                return true;
            }
            catch
            {
                return false;
            }
        }//killProcess Method

        //This method accepts a cab file, then utilizes unzip to extract files to a defined location.
        internal int launchCabarc(string strCabFilePath, string strTargetBasePath, string strTargetFolder, string args)
        {
            // Extracts an archive with unzip.exe into strTargetBasePath + strTargetFolder, joined
            // with no separator. VerifyAndMovePatchCabs passes the Updater7 path with its trailing
            // backslash plus the SP name, giving Updater7\<SP>. VerifyAndMoveCabFile passes the
            // trimmed path and "" to extract straight into Updater7. Returns 0 once unzip exits,
            // whatever its exit code, and 1 for a missing file, a failed signature check or an
            // exception.
            string logMessage;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strCabFilePath = " + strCabFilePath);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strTargetBasePath = " + strTargetBasePath);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strTargetFolder = " + strTargetFolder);
                LogWrite.addEntry("App().CommonFunctions().launchCabarc(): args = " + args);
                if (File.Exists(strCabFilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Launch path exists.");
                    // The target folder is created before the signature check, so a rejected
                    // archive still leaves an empty folder behind.
                    if (!Directory.Exists(strTargetBasePath + strTargetFolder + "\\"))
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Target path: " + strTargetBasePath + strTargetFolder + "\\ does not exists. Creating directory.");
                        Directory.CreateDirectory(strTargetBasePath + strTargetFolder + "\\");
                    }
                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Preparing CAB signature verification.");
                    int hpSigVerified = verifyHPSignature(strCabFilePath);
                    if (hpSigVerified == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB signature verified.");
                        string strExtractEXEpath = programfilesdir + "\\MellaDor\\IXVEVO Health Check\\Tools\\unzip.exe";
                        // On 64-bit systems the tool is taken from the x86 Program Files tree held
                        // in programfilesdir64.
                        if (is64BitSystem())
                        {
                            strExtractEXEpath = programfilesdir64 + "\\MellaDor\\IXVEVO Health Check\\Tools\\unzip.exe";
                        }
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): strExtractEXEpath = " + strExtractEXEpath);
                        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                        System.Diagnostics.Process exe = new System.Diagnostics.Process();
                        info.FileName = strExtractEXEpath;
                        // -qq makes unzip run silently and -d names the destination. Both paths
                        // are quoted, so spaces in ProgramData paths are kept intact.
                        info.Arguments = "-qq \"" + strCabFilePath + "\" -d \"" + strTargetBasePath + strTargetFolder + "\"";
                        info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                        info.CreateNoWindow = true;
                        exe.StartInfo = info;
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): Arguments = " + info.Arguments);
                        exe.Start();
                        // There is no timeout, so extraction blocks the caller until unzip ends.
                        exe.WaitForExit();
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB succesfully extracted. Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB signature verification failed.  Exiting method.");
                        return 1;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchCabarc(): CAB not found. Exiting method.");
                    return 1;
                }
            }
            catch (Exception e)
            {
                logMessage = "App().CommonFunctions().launchCabarc(): Error occurred e = " + e.Message.ToString();
                LogWrite.addEntry(logMessage);
                return 1;
            }
        }//launchCabarc method

        //This method downloads a file based off its URL input to the User's Temp directory.
        internal int downloadFile(string strWebAddress)
    {
        bool result = true;
        LogWrite.addEntry("App().CommonFunctions().downloadFile(): Entering method.");
        LogWrite.addEntry("App().CommonFunctions().downloadFile(): strWebAddress = " + strWebAddress);
        try
        {
            try 
            {
                // Read at call time, whereas the tempdir field was expanded when the type was
                // first used. The verify helpers look for the download under tempdir, so both must
                // name the same folder.
                string strPath = System.Environment.GetEnvironmentVariable("temp");
                // A URL with no slash gives LastIndexOf -1, and the whole text becomes the file
                // name. A URL ending in a slash gives an empty name, and creating the FileStream
                // below then fails.
                string strFile = strWebAddress.Substring((strWebAddress.LastIndexOf('/') + 1));
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): strPath = " + strPath);
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): strFile = " + strFile);

                // FileMode.Create truncates any earlier file of the same name. The file is created
                // before the request is sent, so a failed request leaves an empty or partial file
                // in TEMP that later existence checks will still find.
                outputStream = new FileStream(strPath + "\\" + strFile, FileMode.Create);
                reqFTP = (HttpWebRequest)HttpWebRequest.Create(new Uri(strWebAddress.Replace("ftp://", "http://")));
                reqFTP.Method = "GET";
                reqFTP.Proxy = WebRequest.DefaultWebProxy;
                // Uses the system default proxy with the credentials of the account the process
                // runs as, so a proxy that requires authentication sees that account.
                reqFTP.Proxy.Credentials = CredentialCache.DefaultCredentials;
                // With KeepAlive false the connection is closed after the response instead of
                // being kept for reuse.
                reqFTP.KeepAlive = false;
                response = (HttpWebResponse)reqFTP.GetResponse();
                ftpStream = response.GetResponseStream();
                long totalBytes = response.ContentLength;
                int bufferSize = 2048;
                int readCount;
                byte[] buffer = new byte[bufferSize];

                // Copies in 2048-byte chunks until Read returns 0 at the end of the stream. The
                // byte count is never compared with ContentLength, so a connection that closes
                // early without an exception still counts as success.
                readCount = ftpStream.Read(buffer, 0, bufferSize);
                while (readCount > 0)
                {
                    outputStream.Write(buffer, 0, readCount);
                    readCount = ftpStream.Read(buffer, 0, bufferSize);
                }
            }
            catch (Exception ex)
            {
                // Errors from the request or the write land here. result is only set to false, so
                // the finally block still closes the streams before the return value is chosen.
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): Inner catch: " + ex.Message.ToString());
                result = false;
            }
            finally
            {
                // Runs after both success and failure. The outer catch below sees only exceptions
                // thrown while these streams are being closed.
                if (ftpStream != null)
                    ftpStream.Close();
                if (outputStream != null)
                    outputStream.Close();
                if (response != null)
                    response.Close();
                LogWrite.addEntry("App().CommonFunctions().downloadFile(): Finally: Clean up.");
            }
        }
        catch(Exception e)
        {
            LogWrite.addEntry("App().CommonFunctions().downloadFile(): Outer catch: " + e.Message.ToString());
            LogWrite.addEntry("App().CommonFunctions().downloadFile(): Outer catch: Exiting Method.");
            return 1;
        }
        if (result == false)
        {
            LogWrite.addEntry("App().CommonFunctions().downloadFile(): Error occurred. Exiting method.");
            return 1;
        }
        else
        {
            LogWrite.addEntry("App().CommonFunctions().downloadFile(): File downloaded succesfully. Exiting method.");
            return 0;
        }
    }//downloadFile Method

    /// <summary>
    /// The signature matches UpdateProgress, so that method can be called through this delegate.
    /// </summary>
    private delegate void UpdateProgessCallback(long BytesRead, long TotalBytes);

    //This method computes the download progress percentage.
    private void UpdateProgress(long BytesRead, long TotalBytes)
    {
        // The multiplication happens in long before the division, so 512 of 2048 bytes gives 51200
        // / 2048 = 25. A TotalBytes of 0 throws DivideByZeroException, and an unknown length of -1
        // gives a negative percentage.
        PercentProgress = Convert.ToInt32((BytesRead * 100) / TotalBytes);
    }

#region Ceement Functions
        //This method gets the CIP from APD.
        internal string getCIPData()
        {
            // First pulls the current value from the Ceement settings, then returns the whole of
            // CIP.ini as UTF-8 text without trimming. Returns "2" when the file is missing or
            // anything throws, including a failure inside synchCIPwithCeement.
            try
            {
                //This function syncronizes HPCeement with GARRIRA in case the user changed Ceement's CIP.
                synchCIPwithCeement();

                string file = optinPath + "\\CIP.ini";
                if (File.Exists(file))
                {
                    // ReadAllText keeps any trailing newline. The values synchCIPwithCeement
                    // writes have none, but a hand-edited file may.
                    return File.ReadAllText(file, Encoding.UTF8);
                }
                else
                {
                    return "2";
                }
            }
            catch
            {
                return "2";
            }
        }//getCIPData Method

        //This function gets the CIP from Ceement and then synchronizes the GARRIRA CIP.
        internal void synchCIPwithCeement()
        {
            //Now we get the CIP used in Ceement.
            string ceementCIP = getCeementOptin();
            // Only "1" and "2" are copied. "0", which getCeementOptin returns when it cannot
            // decide, leaves CIP.ini untouched. The file is overwritten only if it already exists,
            // so this method never creates it. There is no try here, so an I/O failure propagates
            // to getCIPData, whose catch returns "2".
            if (ceementCIP == "1" || ceementCIP == "2")
            {
                string file = optinPath + "\\CIP.ini";
                if (File.Exists(file))
                {
                    File.WriteAllText(file, ceementCIP);
                }
            }
        }//synchCIPwithCeement Method

        //This method gets the CIP from Ceement.
        internal string getCeementOptin()
        {
            // Maps the Ceement ini file to "1" when it contains Track=1, "2" when it contains
            // Track=0, and "0" otherwise. The file path comes from value CeeIniFile under
            // HKLM\Software\[Wow6432Node\]MellaDor\SDPApp. A missing key makes OpenSubKey return
            // null, the chained GetValue then throws, and the result is "0".
            try
            {
                string file = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\SDPApp").GetValue("CeeIniFile");
                // Lowercasing the whole path is harmless because Windows file names ignore case.
                // It lets the %programdata% placeholder match in whatever case the path was
                // stored.
                if (file.ToLower().Contains("%programdata%")) { file = file.ToLower().Replace("%programdata%", Environment.GetEnvironmentVariable("programdata")); }
                if (File.Exists(file))
                {
                    // Both checks are substring searches made in order. A file with both lines
                    // therefore answers "1", and a line such as Track=10 also counts as Track=1.
                    string fileData = File.ReadAllText(file);
                    //Search for the string "Track=1" as it is tied to the UCD and feature in Ceement.
                    if (fileData.IndexOf("Track=1") != -1)
                        return "1";
                    //Search for the string "Track=0" as it is tied to the UCD and feature in Ceement.
                    if (fileData.IndexOf("Track=0") != -1)
                        return "2";
                }
                return "0";
            }
            catch
            {
                return "0";
            }
        }//getCeementOptin Method
        #endregion Ceement Functions

#region Registry Reader/Writer Functions
        //Function is used to look on the local registry for the registry key value.
        internal string getServerAddress()
        {
            LogWrite.addEntry("App().CommonFunctions().getServerAddress():Entering method.");
            try
            {
                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\CPSS\\ServerName");
                if (strReadUpdateRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Registry Key value unreadable.");
                    LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Result = updateserver.example");
                    return "updateserver.example";
                }
                LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Server key found.");
                LogWrite.addEntry("App().CommonFunctions().getServerAddress(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);
                return strReadUpdateRegistryResult;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getServerAddress(): Catch statement = " + ex.Message);
                return "updateserver.example";
            }
        }//getServerAddress Method

        //Function is used to look on the local registry for the registry key value.
        internal bool getUpdateOptinStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): Entering method.");
            try
            {
                // The Install value is the primary source. When it is non-empty it is copied to
                // the OptinStatusBackup value; when it is empty the backup is read instead. A
                // level removed from the primary location therefore keeps its last known value.
                // The result of the backup write is ignored and does not change the answer.
                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");
                LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);
                if (strReadUpdateRegistryResult != "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                }

                // Levels 1, 2 and 3 all count as opted in here. getUpdateInstallStatus accepts
                // only 2 and 3, and getVisibilityStatus accepts only 1. Example: an empty primary
                // value with a backup of "2" returns true.
                if (strReadUpdateRegistryResult == "1" || strReadUpdateRegistryResult == "2" || strReadUpdateRegistryResult == "3")
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): User opted in for updates. Exiting method.");
                    return true;
                }
                LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): User not opted in for updates. Exiting method.");
                return false;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getUpdateOptinStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }//getUpdateOptinStatus Method

        //Function is used to look on the local registry for the registry key value.
        internal bool getUpdateInstallStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Entering method.");
            try
            {
                // Same primary-then-backup read, and the same backup write, as
                // getUpdateOptinStatus.
                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");
                LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);
                if (strReadUpdateRegistryResult != "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                }

                // Only levels 2 and 3 count. Level 1 returns false here, even though
                // getUpdateOptinStatus treats it as opted in.
                if (strReadUpdateRegistryResult == "2" || strReadUpdateRegistryResult == "3")
                {
                    LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): User opted in for updates. Exiting method.");
                    return true;
                }
                LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): User not opted in for updates. Exiting method.");
                return false;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getUpdateInstallStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }//getUpdateInstallStatus Method

        //Function is used to look on the local registry for the registry key value.
        internal bool getVisibilityStatus()
        {
            LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus():Entering method.");
            try
            {
                // Same primary-then-backup read and backup write as the two methods above.
                string strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPHC\\Install");
                LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): strReadUpdateRegistryResult = " + strReadUpdateRegistryResult);
                if (strReadUpdateRegistryResult != "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Valid Optin value.  Writing backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    SoftwareRegistryWriter("MellaDor\\DrariRix\\OptinStatusBackup", strReadUpdateRegistryResult);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Invalid Optin value.  Reading backup: MellaDor\\DrariRix\\OptinStatusBackup");
                    strReadUpdateRegistryResult = RegistryReaderSoftware("MellaDor\\DrariRix\\OptinStatusBackup");
                }
                // Only level 1 counts. Levels 2 and 3 return false here.
                if (strReadUpdateRegistryResult == "1")
                {
                    LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): User opted for visibility. Exiting method.");
                    return true;
                }
                LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): User not opted in for visibility. Exiting method.");
                return false;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().getVisibilityStatus(): Catch statement = " + ex.Message);
                return false;
            }
        }//getVisibilityStatus Method
#endregion Registry Reader/Writer Functions

        //This method compares offline file versions to online file versions.
        internal bool[] GetHPSFversionXML(string serverLocation)
        {
            // The result slots are: [0] a newer DrariRix exists on the server, [1] a newer
            // HPSFdetect exists, [2] the server enables reporting. Any exception yields three
            // falses, so an unreachable server means no update and no reporting. The server file
            // path is built from the host, a fixed path, the PLID, Resources and
            // GlobalDataClass.UpdaterServerDirectory.
            bool[] arrBoolAndValue = {false, false, false};
            try
            {
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Getting PLID for server path.");
                // An empty PLID still builds a URL, with an empty segment where the product line
                // belongs, and the request then fails.
                string strPLID = getPLID();

                string strFile = "HPSFversion.xml";
                string strServerFile = "http://" + serverLocation + "/hpapps/OnlineDiag/ActiveCheck/" + strPLID + "/Resources/" + GlobalDataClass.UpdaterServerDirectory + "/" + strFile;
                bool boolHPSFdetectUpdateNeeded = false, boolDrariRixUpdateNeeded = false, boolReportingEnabledCheck = false;

                // The downloaded text is discarded. This call only proves that the file can be
                // reached through the default proxy, so a network failure goes to the catch before
                // any version is parsed. Each helper call below then loads the same URL again.
                using (WebClient wc = new WebClient())
                {
                    wc.Proxy = WebRequest.DefaultWebProxy;
                    wc.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    wc.Encoding = System.Text.Encoding.UTF8;
                    wc.DownloadString(strServerFile);
                }
                Version DrariRixXMLVersion = ReturnXMLNodeValueByNodeReference(strServerFile, "/GARRIRA/Comp", "Name", "DrariRix", "Ver");
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixXMLVersion = " + DrariRixXMLVersion.ToString());
                Version HPSFdetectXMLVersion = ReturnXMLNodeValueByNodeReference(strServerFile, "/GARRIRA/Comp", "Name", "HPSFdetect", "Ver");
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectXMLVersion = " + HPSFdetectXMLVersion.ToString());
                // String variant: returns "" when the entry is missing, and the Contains test
                // below treats "" as disabled.
                string strReportingEnabledCheck = ReturnXMLNodeStringValueByNodeReference(strServerFile, "/GARRIRA/Comp", "Name", "ReportingEnabled", "Value");

                //Get the local file versions.
                string strHPSFdetectPathAndFile = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFdetect.exe";
                // ToString(4) always yields four fields, so the local version is compared field by
                // field with the server's.
                Version DrariRixLocalVersion = new Version(Assembly.GetExecutingAssembly().GetName().Version.ToString(4));
                Version HPSFdetectLocalVersion = new Version(0, 0, 0, 0);
                if (Directory.Exists(programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\") && File.Exists(programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\HPSFdetect.exe"))
                {
                    HPSFdetectLocalVersion = new Version(System.Diagnostics.FileVersionInfo.GetVersionInfo(strHPSFdetectPathAndFile).FileVersion);
                }

                //DrariRix needs an update?
                if (DrariRixXMLVersion > DrariRixLocalVersion)
                {
                    boolDrariRixUpdateNeeded = true;
                }

                //HPSFdetect needs an update?
                if (HPSFdetectXMLVersion > HPSFdetectLocalVersion)
                {
                    boolHPSFdetectUpdateNeeded = true;
                }

                // Lowercased substring test: True, TRUE and any text that merely contains true all
                // enable reporting, while an empty value does not.
                if (strReportingEnabledCheck.ToLower().Contains("true"))
                {
                    boolReportingEnabledCheck = true;
                }
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixXMLVersion = " + DrariRixXMLVersion.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): DrariRixLocalVersion = " + DrariRixLocalVersion.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectXMLVersion = " + HPSFdetectXMLVersion.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): HPSFdetectLocalVersion = " + HPSFdetectLocalVersion.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolDrariRixUpdateNeeded = " + boolDrariRixUpdateNeeded.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolHPSFdetectUpdateNeeded = " + boolHPSFdetectUpdateNeeded.ToString());
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): strReportingEnabledCheck = " + strReportingEnabledCheck);
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): boolReportingEnabledCheck = " + boolReportingEnabledCheck.ToString());
                arrBoolAndValue[0] = boolDrariRixUpdateNeeded;
                arrBoolAndValue[1] = boolHPSFdetectUpdateNeeded;
                arrBoolAndValue[2] = boolReportingEnabledCheck;
                return arrBoolAndValue;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().GetHPSFversionXML(): Catch statement = " + e.Message);
                arrBoolAndValue[0] = false;
                arrBoolAndValue[1] = false;
                arrBoolAndValue[2] = false;
                return arrBoolAndValue;
            }
        }

        /// <summary>
        /// Builds the flat item list that every install step walks: five strings per item (GUID,
        /// Name, SP, URL or File, PayloadVersion), with the upgrade entry first when present, then
        /// each patch. Items whose Attempts count in HPSFupdate.xml has reached 5 are left out.
        /// DownloadPatchFiles, VerifyAndMovePatchCabs, LaunchPatches, PatchesPostponed and
        /// CheckAndReportObjectResult all read indexes 5*x to 5*x+4, so the length must stay a
        /// multiple of five. On an exception, the entries collected so far are returned.
        /// </summary>
        internal string[] BuildDetectionStringArray(string strXMLfilePath)
        {
             List<string> arrStrDetectedPatches = new List<string> { };
            try
            {
                LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Entering method.");
                //Now navigate through the applicable patches and build the required dection array.
                XmlDocument xDoc = new XmlDocument();
                string strUpgradeGUID = "";
                string strUpgradeName = "";
                string strUpgradeSoftPAQ = "";
                string strUpgradeURL = "";
                string strPayloadVersion = "";
                //Detect the DORDALIO update piece and store value if the retry value is less than 5.
                string[] strUpgradeDetect = ReturnUpgradeXMLNodeValues(strXMLfilePath);
                // An empty GUID means HPSFdetect.xml had no readable Upgrade node or could not be
                // loaded, and the upgrade slot is then skipped entirely.
                if (strUpgradeDetect[0] != "")
                {
                    int intUpdateRetryInfo = ReturnRetryInfoFromXMLNode(strUpgradeDetect[0]);
                    LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): intUpdateRetryInfo = " + intUpdateRetryInfo.ToString());
                    // ReturnRetryInfoFromXMLNode gives 0 for a GUID with no history, so new items
                    // are always included. Counts 0 to 4 pass; a count of 5 or more drops the
                    // item.
                    if (intUpdateRetryInfo < 5)
                    {
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Adding update object info to list.");
                        // Copies all five upgrade fields, relying on ReturnUpgradeXMLNodeValues
                        // always returning exactly five strings.
                        for (int y = 0; y < 5; y++)
                        {
                            arrStrDetectedPatches.Add(strUpgradeDetect[y]);
                        }
                    }
                }

                //This code detect applicable patches and store the values.
                string[] strPatchDetect = ReturnPatchXMLNodeValues(strXMLfilePath);
                if (strPatchDetect.Length > 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Adding patch object info to list.");
                    // Moves one item per pass: a length of 15 gives x = 0, 1, 2, reading indexes
                    // 0-4, 5-9 and 10-14. ReturnPatchXMLNodeValues always emits five strings per
                    // patch, so 5*x+4 stays in range.
                    for (int x = 0; (5 * x) < strPatchDetect.Length; x++)
                    {
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Patches Detected FOR loop: Index x = " + x.ToString());
                        // For patches the fourth field is the File element rather than a URL.
                        // Later steps tell the two kinds apart by looking for http or ftp in that
                        // field.
                        strUpgradeGUID = strPatchDetect[(5 * x)];
                        strUpgradeName = strPatchDetect[(5 * x) + 1];
                        strUpgradeSoftPAQ = strPatchDetect[(5 * x) + 2];
                        strUpgradeURL = strPatchDetect[(5 * x) + 3];
                        strPayloadVersion = strPatchDetect[(5 * x) + 4];
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strGUID = " + strUpgradeGUID);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strName = " + strUpgradeName);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strSoftPAQ = " + strUpgradeSoftPAQ);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strFile = " + strUpgradeURL);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): strPayloadVersion = " + strPayloadVersion);
                        int intPatchRetryInfo = ReturnRetryInfoFromXMLNode(strUpgradeGUID);
                        LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): intPatchRetryInfo = " + intPatchRetryInfo.ToString());
                        // Same retry limit as the upgrade entry above and as LaunchPatches.
                        if (intPatchRetryInfo < 5)
                        {
                            arrStrDetectedPatches.Add(strUpgradeGUID);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strUpgradeGUID);
                            arrStrDetectedPatches.Add(strUpgradeName);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strUpgradeName);
                            arrStrDetectedPatches.Add(strUpgradeSoftPAQ);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strUpgradeSoftPAQ);
                            arrStrDetectedPatches.Add(strUpgradeURL);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strUpgradeURL);
                            arrStrDetectedPatches.Add(strPayloadVersion);
                            LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Added to detection string array: " + strPayloadVersion);
                        }
                    }
                }

                return arrStrDetectedPatches.ToArray();
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().BuildDetectionStringArray(): Catch statement = " + e.Message);
                return arrStrDetectedPatches.ToArray();
            }
        }//DetectPatches Method

        /// <summary>
        /// Returns true only when HPSFdetect.xml in the Updater7 folder has an Upgrade GUID with
        /// some text. A missing file, bad XML or an empty GUID all give false. SelectSingleNode
        /// takes the first match in document order, so with several Upgrade nodes only the first
        /// GUID decides.
        /// </summary>
        internal bool DORDALIOUpgradeDetected()
        {
            try
            {
                string strDetectXMLfilePath = strDrariRixPath + "HPSFdetect.xml";

                string strTargetNodePath = "/Detect/Upgrade/GUID";

                LogWrite.addEntry("App().CommonFunctions().DORDALIOUpgradeDetected(): Entering method.");
                XmlDocument xDoc = new XmlDocument();
                LogWrite.addEntry("App().CommonFunctions().DORDALIOUpgradeDetected(): Loading XML file: " + strDetectXMLfilePath);
                xDoc.Load(strDetectXMLfilePath);
                XmlNode searchNode = xDoc.SelectSingleNode(strTargetNodePath);

                if (searchNode != null && searchNode.InnerText.Length > 0)
                {
                    return true;
                }
                return false;
            }
            catch
            {
                return false;

            }
        }//DORDALIOUpgradeDetected Method.

        /// <summary>
        /// Re-runs HPSFdetect.exe through launchEXE, so the detector must pass the signature check.
        /// Returns true only when the detector exits with 0 and the fresh HPSFdetect.xml still
        /// lists strRefGUID. LaunchPatches calls this just before installing, so an item that is no
        /// longer detected since the list was built is skipped. Patch entries are searched before
        /// the Upgrade entry.
        /// </summary>
        internal bool ReconfirmObjects(string strRefGUID)
        {
            int intReturnCode = 0;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Entering method.");
                string strDetectEXEpath = strDrariRixPath + "HPSFdetect.exe";
                if (File.Exists(strDetectEXEpath))
                {
                    LogWrite.addEntry("App(): Launching HPSFdetect.exe.");
                    // The detector rewrites HPSFdetect.xml, so it must finish before the file is
                    // read below. This can take up to launchEXE's 40-minute limit.
                    intReturnCode = launchEXE(strDetectEXEpath, "");
                    if (intReturnCode == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Read HPSFdetect.exe results.");
                        //Get detected Patches to confirm and log.
                        string strDetectXMLfilePath = strDrariRixPath + "HPSFdetect.xml";
                        //Get applicable Patches.
                        string[] strListPatches = BuildDetectionStringArray(strDetectXMLfilePath);

                        //Load xml file containing detection results.
                        XmlDocument xDoc = new XmlDocument();
                        string strXMLfilePath = strDetectXMLfilePath;
                        string strRefParentNodePath = "/Detect/Patch";
                        string strRefNodeName = "GUID";
                        string strRefNodeNameExpectedValue = strRefGUID;

                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Loading XML file: " + strXMLfilePath);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefParentNodePath = " + strRefParentNodePath);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefNodeName = " + strRefNodeName);
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                        xDoc.Load(strXMLfilePath);

                        XmlNodeList xNodes = xDoc.SelectNodes(strRefParentNodePath);
                        foreach (XmlNode xNode in xNodes)
                        {
                            // The indexer returns the first child element with that name, or null.
                            // An entry without a GUID child throws, and the catch returns false
                            // even if a later entry would have matched.
                            string nodeValue = xNode[strRefNodeName].InnerText;
                            if (nodeValue == strRefNodeNameExpectedValue)
                            {//Reference guid found.
                                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found in Patch section: " + strRefGUID);
                                return true;
                            }
                        }

                        //Now check the update section.
                        strRefParentNodePath = "/Detect/Upgrade";
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): strRefParentNodePath = " + strRefParentNodePath);
                        // The Upgrade section is searched only when no Patch entry matched.
                        xNodes = xDoc.SelectNodes(strRefParentNodePath);
                        foreach (XmlNode xNode in xNodes)
                        {
                            string nodeValue = xNode[strRefNodeName].InnerText;
                            if (nodeValue == strRefNodeNameExpectedValue)
                            {//Reference guid found.
                                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found in Upgrade section: " + strRefGUID);
                                return true;
                            }
                        }
                        LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Reference GUID found: " + strRefGUID);
                        return false;
                    }
                    LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): HPSFdetect did not return 0.");
                    return false;
                }
                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): HPSFdetect.exe does not exist.");
                return false;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().RedetectObjects(): Catch statement = " + e.Message);
                return false;
            }
        }//ReconfirmObjects Method

        internal string[] ReturnUpgradeXMLNodeValues(string strXMLfilePath)
        {
            // Always returns exactly five strings in the order GUID, Name, SP, URL,
            // PayloadVersion. All five are "" when there is no Upgrade node or anything fails.
            // BuildDetectionStringArray copies indexes 0 to 4 without checking, so this length
            // must not change.
            string[] arrStrUpgradeDetect = { "", "", "", "", "" };
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Entering method.");
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                string strUpgradeGUID = "";
                string strUpgradeName = "";
                string strUpgradeSP = "";
                string strUpgradeURL = "";
                string strPayloadVersion = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                // get the node/element with the path specified
                XmlNodeList xNodes = xDoc.SelectNodes("/Detect/Upgrade");

                // loop through all the elements/nodes found with the given path
                foreach (XmlNode xNode in xNodes)
                {
                    // With several Upgrade nodes, each pass overwrites the locals, so the last
                    // node in the document wins. A node missing any of the five children throws,
                    // and the catch returns five empty strings.
                    strUpgradeGUID = xNode["GUID"].InnerText;
                    strUpgradeName = xNode["Name"].InnerText;
                    strUpgradeSP = xNode["SP"].InnerText;
                    strUpgradeURL = xNode["URL"].InnerText;
                    strPayloadVersion = xNode["PayloadVersion"].InnerText;

                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strGUID = " + strUpgradeGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strName = " + strUpgradeName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strSoftPAQ = " + strUpgradeSP);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strURL = " + strUpgradeURL);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): strPayloadVersion = " + strPayloadVersion);
                }
                arrStrUpgradeDetect[0] = strUpgradeGUID;
                arrStrUpgradeDetect[1] = strUpgradeName;
                arrStrUpgradeDetect[2] = strUpgradeSP;
                arrStrUpgradeDetect[3] = strUpgradeURL;
                arrStrUpgradeDetect[4] = strPayloadVersion;

                return arrStrUpgradeDetect;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpgradeXMLNodeValues(): Catch statement = " + e.Message);
                // Resets every slot, so a failure after the loop has started never leaves a
                // half-filled result.
                arrStrUpgradeDetect[0] = "";
                arrStrUpgradeDetect[1] = "";
                arrStrUpgradeDetect[2] = "";
                arrStrUpgradeDetect[3] = "";
                arrStrUpgradeDetect[4] = "";

                return arrStrUpgradeDetect;
            }
        }//ReturnUpgradeXMLNodeValues

        internal string[] ReturnPatchXMLNodeValues(string strXMLfilePath)
        {
             // Returns five strings per Patch node: GUID, Name, SP, File and an empty fifth slot.
             // The fifth slot keeps the stride the same as the upgrade entry's. On an exception,
             // the groups finished so far are returned.
             List<string> arrStrPatchDetect = new List<string> { };
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Entering method.");
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                // get the node/element with the path specified
                XmlNodeList xNodes = xDoc.SelectNodes("/Detect/Patch");

                // loop through all the elements/nodes found with the given path
                foreach (XmlNode xNode in xNodes)
                {
                    // All four reads happen before the first Add. A node missing a child therefore
                    // throws before any part of its group is added, and the list stays a multiple
                    // of five.
                    strPatchGUID = xNode["GUID"].InnerText;
                    strPatchName = xNode["Name"].InnerText;
                    strPatchSP = xNode["SP"].InnerText;
                    strPatchFile = xNode["File"].InnerText;

                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strSoftPAQ = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): strFile = " + strPatchFile);
                    arrStrPatchDetect.Add(strPatchGUID);
                    arrStrPatchDetect.Add(strPatchName);
                    arrStrPatchDetect.Add(strPatchSP);
                    arrStrPatchDetect.Add(strPatchFile);
                    // Placeholder for PayloadVersion, which Patch nodes do not carry.
                    arrStrPatchDetect.Add("");

                }

                return arrStrPatchDetect.ToArray();
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnPatchXMLNodeValues(): Catch statement = " + e.Message);

                return arrStrPatchDetect.ToArray();
            }
        }//ReturnPatchXMLNodeValues

        internal string[] ReturnUpdateXMLNodeValues(string strXMLfilePath)
        {
             // Reads the same Patch nodes as ReturnPatchXMLNodeValues but takes URL instead of
             // File, and emits four strings per node with no fifth slot. Its output therefore does
             // not fit the five-string stride that the install loops expect. A Patch node without
             // a URL child throws, and the groups gathered so far are returned.
             List<string> arrStrUpdateDetect = new List<string> { };
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Entering method.");
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchURL = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                // get the node/element with the path specified
                XmlNodeList xNodes = xDoc.SelectNodes("/Detect/Patch");

                // loop through all the elements/nodes found with the given path
                foreach (XmlNode xNode in xNodes)
                {
                    strPatchGUID = xNode["GUID"].InnerText;
                    strPatchName = xNode["Name"].InnerText;
                    strPatchSP = xNode["SP"].InnerText;
                    strPatchURL = xNode["URL"].InnerText;

                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strSoftPAQ = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): strURL = " + strPatchURL);
                    arrStrUpdateDetect.Add(strPatchGUID);
                    arrStrUpdateDetect.Add(strPatchName);
                    arrStrUpdateDetect.Add(strPatchSP);
                    arrStrUpdateDetect.Add(strPatchURL);

                }

                return arrStrUpdateDetect.ToArray();
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnUpdateXMLNodeValues(): Catch statement = " + e.Message);

                return arrStrUpdateDetect.ToArray();
            }
        }//ReturnUpdateXMLNodeValues

        /// <summary>
        /// Returns true when the XPath matches at least one node. A missing file, bad XML and an
        /// invalid XPath all return false, the same as an absent node;
        /// CheckValidityAndCleanXMLStatusFile relies on that.
        /// </summary>
        internal bool XMLNodeExistCheck(string strXMLfilePath, string strTargetNodePath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Entering method.");

                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);

                XmlNode searchNode = xDoc.SelectSingleNode(strTargetNodePath);

                if (searchNode != null)
                {
                    LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Node: \"" + strTargetNodePath + "\" found. Returning true.");
                    return true;
                }
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Node: \"" + strTargetNodePath + "\" not found. Returning false.");
                return false;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().XMLNodeExistCheck(): Catch statement: e = " + e.Message);
                return false;
            }
        }//XMLNodeExistCheck Method

        /// <summary>
        /// General lookup: among the nodes at strRefParentNodePath, finds one whose strRefNodeName
        /// child equals strRefNodeNameExpectedValue and returns the text of its strTargetNodeName
        /// child. The loop does not stop at a match, so with duplicates the last one wins. Returns
        /// "" when nothing matches or anything throws, including when one node lacks the reference
        /// child. Example: CheckAndReportObjectResult passes HPSFupdate.xml, /Status/UPDATE, GUID,
        /// its GUID and Status to get the stored pass, fail or postpone.
        /// </summary>
        internal string ReturnXMLNodeStringValueByNodeReference(string strXMLfilePath, string strRefParentNodePath, string strRefNodeName, string strRefNodeNameExpectedValue, string strTargetNodeName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Entering method.");

                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                // With XmlResolver set to null, the loader does not fetch external DTDs or
                // entities referenced by the document.
                xDoc.XmlResolver = null;
                string strTargetValue = "";

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                XmlNodeList xNodes = xDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xNode in xNodes)
                {
                    string nodeValue = xNode[strRefNodeName].InnerText;
                    if (nodeValue == strRefNodeNameExpectedValue)
                    {//Reference node found. Read target value.
                        // A matching node without the target child throws here, and the whole call
                        // returns "".
                        strTargetValue = xNode[strTargetNodeName].InnerText;
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Node value found: strTargetValue = " + strTargetValue.ToString());
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): strTargetValue = " + strTargetValue);
                return strTargetValue;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeStringValueByNodeReference(): Catch statement = " + e.Message);
                return "";
            }
        }//ReturnXMLNodeValue

        internal Version ReturnXMLNodeValueByNodeReference(string strXMLfilePath, string strRefParentNodePath, string strRefNodeName, string strRefNodeNameExpectedValue, string strTargetNodeName)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Entering method.");

                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                xDoc.XmlResolver = null;
                Version FileVersionXML = new Version(0, 0, 0, 0);

                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                XmlNodeList xNodes = xDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xNode in xNodes)
                {
                    string nodeValue = xNode[strRefNodeName].InnerText;
                    if (nodeValue == strRefNodeNameExpectedValue)
                    {//Reference node found. Read target version.
                        FileVersionXML = new Version(xNode[strTargetNodeName].InnerText);
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Node value found: FileVersionXML = " + FileVersionXML.ToString());
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): FileVersionXML = " + FileVersionXML.ToString());
                return FileVersionXML;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnXMLNodeValueByNodeReference(): Catch statement = " + e.Message);
                return new Version(0, 0, 0, 0);
            }
        }//ReturnXMLNodeValue

        /// <summary>
        /// Reads the Attempts count for strRefGUID from the UPDATE entries in HPSFupdate.xml.
        /// Returns 0 when the file is missing, the GUID has no entry, or Attempts is not an
        /// integer, so an unreadable count makes the item eligible again under the limit of 5. With
        /// duplicate GUIDs, the last entry's count is returned.
        /// </summary>
        internal int ReturnRetryInfoFromXMLNode(string strRefGUID)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Entering method.");
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                int intAttempts = 0;

                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                string strRefParentNodePath = "/Status/UPDATE";
                string strRefNodeName = "GUID";
                string strTargetNodeName = "Attempts";
                string strRefNodeNameExpectedValue = strRefGUID;

                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Loading XML file: " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): strTargetNodeName = " + strTargetNodeName);

                // The file is loaded on every call. UpdateGARRIRAUpdateFilePendingStatus calls
                // this once per failed entry, so the file is reread each time.
                xDoc.Load(strXMLfilePath);

                XmlNodeList xNodes = xDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xNode in xNodes)
                {
                    string nodeValue = xNode[strRefNodeName].InnerText;
                    if (nodeValue == strRefNodeNameExpectedValue)
                    {//Reference guid found. Read attempt count;
                        // Convert.ToInt32 throws FormatException on non-numeric text, including an
                        // empty element, and the catch then answers 0.
                        intAttempts = Convert.ToInt32(xNode[strTargetNodeName].InnerText);
                        LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Node value found.");
                        LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Node value found: intAttempts = " + intAttempts.ToString());
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): intAttempts = " + intAttempts.ToString());
                return intAttempts;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ReturnRetryInfoFromXMLNode(): Catch statement = " + e.Message);
                return 0;
            }
        }//ReturnRetryInfoFromXMLNode Method.

        /// <summary>
        /// Sets one child of the UPDATE entry for strRefGUID and saves the whole file. Returns 0,
        /// or 1 when the GUID is absent, the target child is missing or any I/O fails. It changes
        /// the first matching entry and returns, while the readers above report the last match, so
        /// with duplicate GUIDs the entry read and the entry written would differ.
        /// </summary>
        internal int ModifyUpdateXMLFileNodeValueByNodeReference(string strRefGUID, string strTargetNodeName, string strTargetNodeValue)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Entering method.");
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                string strRefParentNodePath = "/Status/UPDATE";
                string strRefNodeName = "GUID";
                string strRefNodeNameExpectedValue = strRefGUID;

                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Loading XML file: " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefParentNodePath = " + strRefParentNodePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefNodeName = " + strRefNodeName);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strRefNodeNameExpectedValue = " + strRefNodeNameExpectedValue);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strTargetNodeName = " + strTargetNodeName);
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): strTargetNodeValue = " + strTargetNodeValue);

                // Each call is a full load and save. AddModifyXMLStatusFile calls this four times
                // in a row for one update.
                xDoc.Load(strXMLfilePath);

                XmlNodeList xNodes = xDoc.SelectNodes(strRefParentNodePath);
                foreach (XmlNode xNode in xNodes)
                {
                    string nodeValue = xNode[strRefNodeName].InnerText;
                    if (nodeValue == strRefNodeNameExpectedValue)
                    {//Reference guid found. Modify target node;
                        // The target child must already exist. The indexer returns null for an
                        // unknown name, the assignment throws, and the file is left unchanged.
                        xNode[strTargetNodeName].InnerText = strTargetNodeValue;
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found.");
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found: Target Node, " + strTargetNodeName + ", changed to " + strTargetNodeValue);
                        LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node found: Committing changes.");
                        xDoc.Save(strXMLfilePath);
                        return 0;
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Reference GUID node not found.");
                return 1;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyUpdateXMLFileNodeValueByNodeReference(): Catch statement = " + e.Message);
                return 1;
            }
        }//ModifyUpdateXMLFileNodeValueByNodeReference

        /// <summary>
        /// Replaces the text of the first node that matches strTargetNodePath and saves. If nothing
        /// matches, SelectSingleNode returns null, the assignment throws, and 1 is returned with
        /// the file untouched. ScheduledTaskNoPriorityActions uses this method to set
        /// /Status/Pending.
        /// </summary>
        internal int ModifyXMLFileNodeValue(string strXMLfilePath, string strTargetNodePath, string strTargetNodeValue)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): strTargetNodePath = " + strTargetNodePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): strTargetNodeValue = " + strTargetNodeValue);
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                xDoc.Load(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Loaded XML file: " + strXMLfilePath);
                //Get the target node
                XmlNode searchedNode = xDoc.SelectSingleNode(strTargetNodePath);

                searchedNode.InnerText = strTargetNodeValue;
                xDoc.Save(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Commit changes.");

                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().ModifyXMLFileNodeValue(): Catch statement = " + e.Message);
                return 1;
            }
        }//ModifyXMLFileNodeValue Method

        /// <summary>
        /// Deletes HPSFupdate.xml when it holds no UPDATE entry. That covers a file with only
        /// Pending and LastCheck, an unparsable file and a missing one; File.Delete does not throw
        /// for a file that is not there. The next WriteXMLStatusFile or AddModifyXMLStatusFile then
        /// recreates the file through CreateXMLStatusFile.
        /// </summary>
        internal void CheckValidityAndCleanXMLStatusFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): Entering method.");
                //Load xml file containing detection results.
                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                bool boolUpdateNodeExists = XMLNodeExistCheck(strXMLfilePath, "/Status/UPDATE");

                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): boolUpdateNodeExists = " + boolUpdateNodeExists.ToString());
                if (boolUpdateNodeExists == false)
                {//No update node data resent. Delete HPSFupdate.xml.
                    LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): File is not valid. Deleting status file.");
                    File.Delete(strXMLfilePath);
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): File is valid.");
                }
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CheckXMLStatusFileValidity(): Catch statement: e = " + e.Message);
            }
        }//CheckValidityAndCleanXMLStatusFile Method

        /// <summary>
        /// Appends one UPDATE entry under the document root and saves. The entry records GUID, a
        /// timestamp, Name, SP, TYPE, Status, Result and Attempts. Returns 0 on success,
        /// CreateXMLStatusFile's code when the file had to be created, or 1 on any exception.
        /// </summary>
        internal int WriteXMLStatusFile(string strXMLfilePath, string strGuid, string strName, string strSP, string strType, string strStatus, string strResult, int intAttempts)
        {
            try
            {
                int intReturnCode = 0;
                DateTime dtStart = DateTime.Now;
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strGuid = " + strGuid);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): dtStart = " + dtStart.ToString());
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strName = " + strName);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strSP = " + strSP);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strType = " + strType);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strStatus = " + strStatus);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strResult = " + strResult);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): intAttempts = " + intAttempts.ToString());
                XmlDocument xDoc = new XmlDocument();
                // CreateXMLStatusFile always writes HPSFupdate.xml in the Updater7 folder,
                // whatever strXMLfilePath says. The load below therefore finds a newly created
                // file only when strXMLfilePath is that same path, as it is when
                // AddModifyXMLStatusFile calls this method.
                if (!File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Status File not found. Creating status file.");
                    intReturnCode += CreateXMLStatusFile();
                    LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): intWriteXMLStatusFileReturnCode = " + intReturnCode);
                }
                xDoc.Load(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): strXMLfilePath loaded.");
                XmlDocumentFragment xDocFrag = xDoc.CreateDocumentFragment();
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Creating InnerXml fragment text.");
                // Values are pasted into the markup as raw text, so a name containing & or < makes
                // the InnerXml assignment throw and no entry is written. The timestamp pattern
                // gives eight date digits, a colon and six digits of 24-hour time.
                xDocFrag.InnerXml = "<UPDATE><GUID>" + strGuid + "</GUID><Datetime>" + dtStart.ToString("yyyyMMdd:HHmmss") + "</Datetime><Name>" + strName + "</Name><SP>" + strSP + "</SP><TYPE>" + strType + "</TYPE><Status>" + strStatus + "</Status><Result>" + strResult + "</Result><Attempts>" + intAttempts.ToString() + "</Attempts></UPDATE>";
                // Appending a fragment moves its children, here the single UPDATE element, under
                // the root.
                xDoc.DocumentElement.AppendChild(xDocFrag);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): XML Fragment appended.");
                xDoc.Save(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): File saved. Exiting method. Exit code = " + intReturnCode);
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().WriteXMLStatusFile(): Catch statement. e = " + e.Message);
                return 1;
            }
        }//WriteXMLStatusFile Method

        /// <summary>
        /// Adds or updates the status entry for strGuid in HPSFupdate.xml. An existing entry gets a
        /// new Datetime, Status and Result, and its Attempts count goes up by one; Name, SP and
        /// TYPE keep their first values. A new GUID is appended with Attempts 1. Returns the sum of
        /// the step codes, so 0 means every step succeeded. Example: an entry at 4 attempts that
        /// fails again reaches 5, and from then on BuildDetectionStringArray and LaunchPatches skip
        /// it.
        /// </summary>
        internal int AddModifyXMLStatusFile(string strGuid, string strName, string strSP, string strType, string strStatus, string strResult)
        {
            try
            {
                int intReturnCode = 0;
                DateTime dtNow = DateTime.Now;
                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";

                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strXMLfilePath = " + strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strGuid = " + strGuid);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): dtNow = " + dtNow.ToString());
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strName = " + strName);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strSP = " + strSP);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strType = " + strType);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strStatus = " + strStatus);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strResult = " + strResult);

                XmlDocument xDoc = new XmlDocument();

                // A missing file is created first, with Pending 0, so the load below can succeed.
                if (!File.Exists(strXMLfilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Status File not found. Creating status file.");
                    intReturnCode += CreateXMLStatusFile();
                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intAddModifyXMLStatusFileReturnCode = " + intReturnCode);
                }
                xDoc.Load(strXMLfilePath);
                // This copy of the document is only searched. The edits below reload and save the
                // file themselves and the method returns right after them, so this copy is never
                // saved and cannot overwrite those edits.
                XmlNodeList xNodes = xDoc.SelectNodes("/Status/UPDATE");
                foreach (XmlNode xNode in xNodes)
                {
                    string nodeValue = xNode["GUID"].InnerText;
                    LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strNodeValue = " + nodeValue);
                    if (nodeValue == strGuid)
                    {//Reference guid found. Modify attempt count;
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Reference GUID node found.");
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Grabbing \"Attempt\" data.");
                        // The count is read before the edits so the increment starts from the
                        // stored value. A non-numeric count reads as 0, so Attempts restarts at 1.
                        int intPatchRetry = ReturnRetryInfoFromXMLNode(strGuid);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intPatchRetry = " + intPatchRetry.ToString());
                        String strUpdatedPatchRetry = (intPatchRetry + 1).ToString();
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): strUpdatedPatchRetry = " + strUpdatedPatchRetry);
                        //Modify xml data.
                        int intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Datetime", dtNow.ToString("yyyyMMdd:HHmmss"));
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Datetime\" = " + intModifyXMLStatus.ToString());
                        intReturnCode += intModifyXMLStatus;
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Status", strStatus);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Status\" = " + intModifyXMLStatus.ToString());
                        intReturnCode += intModifyXMLStatus;
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Result", strResult);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Result\" = " + intModifyXMLStatus.ToString());
                        intReturnCode += intModifyXMLStatus;
                        intModifyXMLStatus = ModifyUpdateXMLFileNodeValueByNodeReference(strGuid, "Attempts", strUpdatedPatchRetry);
                        LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intModifyXMLStatus for \"Attempts\" = " + intModifyXMLStatus.ToString());
                        intReturnCode += intModifyXMLStatus;
                        return intReturnCode;
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Reference GUID node not found. Creating new entry.");

                // Attempts starts at 1 because this call is itself the first attempt.
                int intCreateNewXMLStatusEntry = WriteXMLStatusFile(strXMLfilePath, strGuid, strName, strSP, strType, strStatus, strResult, 1);
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): intCreateNewXMLStatusEntry = " + intCreateNewXMLStatusEntry.ToString());
                intReturnCode += intCreateNewXMLStatusEntry;
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().AddModifyXMLStatusFile(): Catch statement. e = " + e.Message);
                return 1;
            }
        }//AddModifyXMLStatusFile Method

        /// <summary>
        /// Writes a fresh HPSFupdate.xml in the Updater7 folder holding Pending 1 and LastCheck,
        /// replacing any existing file and its UPDATE entries. A null encoding makes XmlTextWriter
        /// write UTF-8. ScheduledTaskNoPriorityActions calls this when GlobalDataClass.XMLfilePath
        /// is missing and then edits that path, so the two steps only work together when that
        /// property names this same file.
        /// </summary>
        internal void CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Entering method.");
                string strStatusFilePath = strDrariRixPath + "HPSFupdate.xml";
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): strStatusFilePath = " + strStatusFilePath);
                DateTime dt = DateTime.Now;
                XmlTextWriter xmlTW = new XmlTextWriter(strStatusFilePath, null);
                xmlTW.WriteStartDocument();
                xmlTW.WriteStartElement("Status");
                //Create node with pending count.
                xmlTW.WriteStartElement("Pending", "");
                xmlTW.WriteString("1");
                xmlTW.WriteEndElement();
                //Create node with last check attempt.
                xmlTW.WriteStartElement("LastCheck", "");
                xmlTW.WriteString(dt.ToString("yyyyMMdd:HHmmss"));
                xmlTW.WriteEndElement();

                // WriteEndDocument closes the Status element that is still open, before Close
                // flushes the file.
                xmlTW.WriteEndDocument();
                xmlTW.Close();
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Success. Exiting method.");
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate(): Catch statement: " + e.Message);
            }
        }//CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate Method.

        /// <summary>
        /// Writes a new HPSFupdate.xml with Pending 0, LastCheck and no UPDATE entries, overwriting
        /// any existing file; returns 0 or 1. UpdateGARRIRAUpdateFilePendingStatus needs the
        /// Pending and LastCheck children created here. If no entry is added first,
        /// CheckValidityAndCleanXMLStatusFile deletes such a file again.
        /// </summary>
        internal int CreateXMLStatusFile()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Entering method.");
                string strStatusFilePath = strDrariRixPath + "HPSFupdate.xml";
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): strStatusFilePath = " + strStatusFilePath);
                DateTime dt = DateTime.Now;
                XmlTextWriter xmlTW = new XmlTextWriter(strStatusFilePath, null);
                xmlTW.WriteStartDocument();
                xmlTW.WriteStartElement("Status");
                //Create node with pending count.
                xmlTW.WriteStartElement("Pending", "");
                xmlTW.WriteString("0");
                xmlTW.WriteEndElement();
                //Create node with last check attempt.
                xmlTW.WriteStartElement("LastCheck", "");
                xmlTW.WriteString(dt.ToString("yyyyMMdd:HHmmss"));
                xmlTW.WriteEndElement();

                xmlTW.WriteEndDocument();
                xmlTW.Close();
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Success. Exiting method.");
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateXMLStatusFile(): Catch statement: " + e.Message);
                return 1;
            }
        }//CreateXMLStatusFile Method.

        /// <summary>
        /// Removes update.xml from the Updater7 folder. A missing file still returns 0; only an
        /// exception, such as the file being locked, returns 1.
        /// </summary>
        internal int deleteCeementTemplate()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Entering method.");
                string templatePath = strDrariRixPath + "update.xml";
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): templatePath = " + templatePath);
                if (File.Exists(templatePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): templatePath exists. Deleting template.");
                    File.Delete(templatePath);
                }
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Exiting method.");
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().deleteCeementTemplate(): Catch statement: e = " + e.Message);
            }
            return 1;
        }//deleteCeementTemplate Method

        /// <summary>
        /// Recreates update.xml in order: delete any old file, create an empty one, grant
        /// BUILTIN\Users full control, then let createTemplate write the XML. The permission is
        /// therefore set before any content is written. The return value reflects only
        /// AddFileSecurity, 0 or 1; createTemplate's own result is not added.
        /// </summary>
        internal int createCeementTemplateBaseFile()
        {
            try
            {
                int intReturnCode = 0;
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Entering method.");
                string templatePath = strDrariRixPath + "update.xml";
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): templatePath = " + templatePath);
                if (File.Exists(templatePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): templatePath exists. Deleting template.");
                    File.Delete(templatePath);
                }

                // CreateNew throws if the file exists. That can only happen right after the delete
                // if another process recreates the file in between, and the catch then returns 1.
                FileStream fs = new FileStream(templatePath, FileMode.CreateNew, FileAccess.Write);
                fs.Close();
                intReturnCode += AddFileSecurity(templatePath);
                createTemplate(templatePath);

                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Exiting method.");
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().createCeementTemplateBaseFile(): Catch statement: e = " + e.Message);
                return 1;
            }
        }//createCeementTemplateBaseFile Method

        /// <summary>
        /// Builds a payload root with an XML declaration and fills it through addProductInfo, then
        /// addSessionTrackingInfo. Each helper inserts its element before the current first child,
        /// so the saved order is session-tracking-info first, then the Product element. Both
        /// helpers swallow their own errors, so this method returns 0 even when a section is
        /// incomplete.
        /// </summary>
        internal int createTemplate(string templatePath)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Entering method.");
                XmlDocument xDoc = new XmlDocument();
                XmlNode xDec = xDoc.CreateXmlDeclaration("1.0", "UTF-8", null);
                xDoc.AppendChild(xDec);
                XmlNode rootNode = xDoc.CreateElement("payload");
                xDoc.AppendChild(rootNode);

                addProductInfo(xDoc);
                addSessionTrackingInfo(xDoc);
                xDoc.Save(templatePath);
                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Exiting method.");
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().createTemplate(): Catch statement: e = " + e.Message);
                return 1;
            }
        }//createTemplate

        internal void addProductInfo(XmlDocument xDoc)
        {

            // Adds the Product description element as the first child of payload, then appends its
            // attribute children one by one. The element is attached before any attribute is
            // built, so an exception partway through leaves the attributes added so far in the
            // template and the rest missing.
            try
            {
                //Create Action information node.
                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Entering method");
                // A bare name selects a child of the document node, which is the payload root that
                // createTemplate created.
                XmlNode rootNode = xDoc.SelectSingleNode("payload");
                XmlElement pNode = xDoc.CreateElement("element");
                pNode.SetAttribute("name", "Product");
                pNode.SetAttribute("type", "Description");
                pNode.SetAttribute("sequence-id", "1");
                if (rootNode.FirstChild != null)
                {
                    rootNode.InsertBefore(pNode, rootNode.FirstChild);
                }
                else
                {
                    rootNode.AppendChild(pNode);
                }

                //Declare here to get data prior to Ceement launch to utilize in embedded actions.
                csSettings.getSysInformation();
                csSettings.getOSInformation();

                //Product
                XmlElement pnNode = xDoc.CreateElement("attribute");
                pnNode.SetAttribute("name", "ProductNumber");
                pnNode.SetAttribute("value", csSettings.ProductNumber);
                pNode.AppendChild(pnNode);

                //OS
                XmlElement osNode = xDoc.CreateElement("attribute");
                osNode.SetAttribute("name", "OS");
                // Joins four settings with dots, in the order name, SKU, architecture, service
                // pack.
                osNode.SetAttribute("value", csSettings.OSName.ToString() + "." + csSettings.OS_SKU.ToString() + "." + csSettings.Architecture.ToString() + "." + csSettings.SPVersion.ToString());
                pNode.AppendChild(osNode);

                //Production
                XmlElement proNode = xDoc.CreateElement("attribute");
                proNode.SetAttribute("name", "Production");
                proNode.SetAttribute("value", csSettings.getBiosInfo());
                pNode.AppendChild(proNode);

                //MFGDate
                XmlElement dateMFGNode = xDoc.CreateElement("attribute");
                dateMFGNode.SetAttribute("name", "MFGDate");
                dateMFGNode.SetAttribute("value", csSettings.ManufacturingDate);
                pNode.AppendChild(dateMFGNode);

                //Programmatically add Product:GARRIRAVersion attribute to Ceement.
                XmlElement garriraVerNode = xDoc.CreateElement("attribute");
                garriraVerNode.SetAttribute("name", "GARRIRAVersion");
                garriraVerNode.SetAttribute("value", csSettings.getGARRIRAVersion());
                pNode.AppendChild(garriraVerNode);

                //GARRIRALanguage
                string strLang = csSettings.getLocaleName((System.Globalization.CultureInfo.CurrentUICulture.Name.ToLower()));
                XmlElement langNode = xDoc.CreateElement("attribute");
                langNode.SetAttribute("name", "GARRIRALanguage");
                langNode.SetAttribute("value", strLang);
                pNode.AppendChild(langNode);

                //Programmatically add Product:OptLevel attribute to Ceement.
                XmlElement optlevelNode = xDoc.CreateElement("attribute");
                optlevelNode.SetAttribute("name", "OptLevel");
                optlevelNode.SetAttribute("value", csSettings.getOptinLevel().ToString());
                pNode.AppendChild(optlevelNode);

                //Programmatically add Product:a7 attribute to Ceement.
                XmlElement a7Node = xDoc.CreateElement("attribute");
                a7Node.SetAttribute("name", "a7"); //This is the Machine Power State
                // a7, a8 and a11 always get the fixed value 98 here; only a9 and a10 carry
                // collected data.
                a7Node.SetAttribute("value", "98");
                pNode.AppendChild(a7Node);

                //Programmatically add Product:a8 attribute to Ceement.
                XmlElement a8Node = xDoc.CreateElement("attribute");
                a8Node.SetAttribute("name", "a8"); //Network Condition
                a8Node.SetAttribute("value", "98");
                pNode.AppendChild(a8Node);

                //Programmatically add Product:a9 attribute to Ceement.
                XmlElement a9Node = xDoc.CreateElement("attribute");
                a9Node.SetAttribute("name", "a9");
                // The update data string goes into the attribute as it is; markup characters in it
                // are escaped when the document is saved.
                string strPayload = csSettings.getUpdateData();
                a9Node.SetAttribute("value", strPayload);
                pNode.AppendChild(a9Node);

                //Use the a10 node for location.
                XmlElement a10Node = xDoc.CreateElement("attribute");
                a10Node.SetAttribute("name", "a10");
                a10Node.SetAttribute("value", csSettings.getLocation());
                pNode.AppendChild(a10Node);

                //Use the a11 node for TYPE of launch.
                XmlElement a11Node = xDoc.CreateElement("attribute");
                a11Node.SetAttribute("name", "a11");
                a11Node.SetAttribute("value", "98");
                pNode.AppendChild(a11Node);

                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Exiting method.");
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().addProductInfo(): Catch statement: e = " + e.Message);
            }
        }//addProductInfo

        internal void addSessionTrackingInfo(XmlDocument xDoc)
        {
            // Adds the session-tracking-info element as the new first child of payload, ahead of
            // the Product element, with DataVersion, start and a3 attributes. Errors are logged
            // and swallowed.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Entering method.");
                XmlNode rootNode = xDoc.SelectSingleNode("payload");
                XmlElement pNode = xDoc.CreateElement("session-tracking-info");
                pNode.SetAttribute("appName", "GARRIRA");
                if (rootNode.FirstChild != null)
                {
                    rootNode.InsertBefore(pNode, rootNode.FirstChild);
                }
                else
                {
                    rootNode.AppendChild(pNode);
                }

                //Create the data version node.
                XmlElement dVnNode = xDoc.CreateElement("attribute");
                dVnNode.SetAttribute("name", "DataVersion");
                dVnNode.SetAttribute("value", "1.0");
                pNode.AppendChild(dVnNode);

                //Create the start date node.
                DateTime dtStart = csSettings.getCurrentDate();
                XmlElement sNode = xDoc.CreateElement("attribute");
                sNode.SetAttribute("name", "start");
                // In this custom format, / and : are replaced by the current culture's date and
                // time separators, h is a 12-hour clock with no AM/PM marker, and the letters UTC
                // are copied literally. As a result, 3 AM and 3 PM print with the same hour.
                sNode.SetAttribute("value", dtStart.ToString("M/d/yyyy h:mm:ss UTC"));
                pNode.AppendChild(sNode);

                //Create combined CC and HPHC enabled completion lists.
                string strCompletionListCodes = "";
                // The list is new and empty, so the first branch always runs and
                // strCompletionListCodes ends up as 0,. The a3 attribute below is written with a
                // fixed 0.
                ArrayList arrCompletionList = new ArrayList();
                if (arrCompletionList.Count == 0)
                {
                    strCompletionListCodes = "0,";
                }
                else
                {
                    for (int x = 0; x < arrCompletionList.Count; x++)
                    {
                        strCompletionListCodes = strCompletionListCodes + arrCompletionList[x] + ",";
                    }
                }

                //Create ListStructure node.
                XmlElement csNode = xDoc.CreateElement("attribute");
                csNode.SetAttribute("name", "a3");
                csNode.SetAttribute("value", "0");
                pNode.AppendChild(csNode);

                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Exiting method.");
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().addSessionTrackingInfo(): Catch statement: e = " + e.Message);
            }
        }//addSessionTrackingInfo

        /// <summary>
        /// Rebuilds update.xml, then compares the stored Status for the item at intPatchListIndex
        /// with strNewStatus. Only when they differ does it build a csSession action from
        /// IssueResult, and it saves the action if ReportingEnabled is true. Callers run this
        /// before AddModifyXMLStatusFile, so the comparison sees the previous run's status: two
        /// fails in a row report once, fail then pass reports again, and a GUID with no entry
        /// always reports. strResult is only logged. Returns the template codes summed, 0 to 2, or
        /// 1 on an exception.
        /// </summary>
        internal int CheckAndReportObjectResult(string[] strListPatches, int intPatchListIndex, string strNewStatus, string strResult)
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Entering method.");
                int intReturnCode = 0;
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Calling deleteCeementTemplate() method.");
                    // The template is rebuilt on every call, even when no status change is
                    // reported below.
                    intReturnCode += deleteCeementTemplate();
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Calling createCeementTemplateBaseFile() method.");
                    intReturnCode += createCeementTemplateBaseFile();
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);
                    csSession SFSession = new csSession();
                    //Define variables
                    bool boolIsSoftPaq = false;
                    string strUpdateFilePath = strDrariRixPath + "HPSFupdate.xml";
                    // intPatchListIndex counts items, not strings: index 2 reads strings 10 to 13.
                    string strPatchGUID = strListPatches[(5 * intPatchListIndex)];
                    string strPatchName = strListPatches[(5 * intPatchListIndex) + 1];
                    string strPatchSP = strListPatches[(5 * intPatchListIndex) + 2];
                    string strPatchFile = strListPatches[(5 * intPatchListIndex) + 3];

                    //To Reduce noise and duplicate reporting check to see if the status has changed.  If it has changed create an "action" containing the information in the status file.
                    //Get the old status.
                    string strOldStatus = ReturnXMLNodeStringValueByNodeReference(strUpdateFilePath, "/Status/UPDATE", "GUID", strPatchGUID, "Status");
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intPatchListIndex = " + intPatchListIndex.ToString());
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strResult = " + strResult);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchSP = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strPatchFile = " + strPatchFile);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strOldStatus = " + strOldStatus);
                    LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strNewStatus = " + strNewStatus);

                    //Check to see if the status has chanted with the last iteration.
                    if (strOldStatus != strNewStatus)
                    {//Statuses are different.  Log the status and create an action.
                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Different status detected.");
                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Creating Ceement data.");
                        // Case-insensitive substring test: any fourth field that contains http or
                        // ftp anywhere is treated as a downloadable package rather than a cab
                        // patch.
                        if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                        {//Is a SoftPAQ.
                            boolIsSoftPaq = true;
                        }
                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): boolIsSoftPaq = " + boolIsSoftPaq.ToString());
                        SFSession.ActionGuid = strPatchGUID;
                        SFSession.ActionName = strPatchName;
                        if (boolIsSoftPaq)
                        {//Is a softpaq.
                            SFSession.ActionType = csSession.ActionTypeEnum.Update;
                        }
                        else
                        {//Is a patch.
                            SFSession.ActionType = csSession.ActionTypeEnum.Patch;
                        }

                        SFSession.ActionImportance = csSession.ActionImportanceEnum.Critical;
                        SFSession.ActionSource = csSession.ActionSourceEnum.ActiveCheck;
                        SFSession.ActionSoftPaq = strPatchSP;
                        // IssueResult holds whatever the last step stored: LaunchPatches sets
                        // SuccessNoReboot, SuccessReboot or the raw exit code, and
                        // VerifyAndMovePatchCabs sets SoftPAQNotInTemp. The as cast gives null for
                        // a missing or non-string value, which leads to the NoResultError branch.
                        string sResult = (Application.Current.Properties["IssueResult"] as string);
                        string strOtherCode = "";
                        string strOtherDescription = "";

                        LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): sResult = " + sResult);

                        // Only Postpone marks the action as NoAction. Failures are still reported
                        // with status Applied and carry their outcome in ActionResult.
                        if (sResult == "Postpone")
                        {
                            SFSession.ActionStatus = csSession.ActionStatusEnum.NoAction;
                        }
                        else
                        {
                            SFSession.ActionStatus = csSession.ActionStatusEnum.Applied;
                        }

                        if (!string.IsNullOrEmpty(sResult))
                        {
                            // Set first, so every branch below that does not choose a sub-code
                            // reports NoSubCode.
                            SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.NoSubCode;
                            if (sResult == "FailDownload")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.FailDownload;
                            }
                            else if (sResult == "SuccessNoReboot")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.SuccessNoReboot;
                            }
                            else if (sResult == "SuccessReboot")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.SuccessReboot;
                            }
                            else if (sResult == "AlreadyUpToDate")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.SuccessNoReboot;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.SuccessAlreadyUpToDate;
                            }
                            else if (sResult == "LockedLocaleDirectory")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.LockedLocaleDir;
                            }
                            else if (sResult == "InstallTimeout")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.FailTimeout;
                            }
                            else if (sResult == "SoftPAQNotInTemp")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.SoftPAQNotInTemp;
                            }
                            else if (sResult == "PatchFileNotFound")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.PatchFileNotFound;
                            }
                            else if (sResult == "CabExtractFail")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.CabExtractFail;
                            }
                            else if (sResult == "HPSignatureVerificationFailed")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.HPSignatureVerificationFailed;
                            }
                            else if (sResult == "NotAdmin")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.NotAdmin;
                            }
                            else if (sResult == "SoftPAQNoExitCode")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.SoftPAQNoExitCode;
                            }
                            else if (sResult == "Postpone")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Postpone1Week;
                            }
                            else if (sResult == "FailForceCloseDORDALIO")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.FailForceCloseDORDALIO;
                            }
                            else if (sResult == "FailForceCloseDORDALIOUpdateEXE1")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.FailForceCloseDORDALIOUpdateEXE1;
                            }
                            else if (sResult == "Cancel")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                            }
                            else if (sResult == "DrariRixAlreadyRunning")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDrariRixAlreadyRunning;
                            }
                            else if (sResult == "DORDALIOAlreadyRunning")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDORDALIOAlreadyRunning;
                            }
                            else if (sResult == "NotAdmin")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelNotAdmin;
                            }
                            else if (sResult == "FTPConnectError")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelNotConnected;
                            }
                            else if (sResult == "DISMIsRunning")
                            {
                                SFSession.ActionResult = FixableIssues.IssueResult.Cancel;
                                SFSession.ActionResultSubCode = FixableIssues.IssueResultSubCode.CancelDISM;
                            }
                            else
                            {
                                // Text not matched above, normally a raw installer exit code from
                                // LaunchPatches, becomes the other-code pair passed to
                                // addActionInfo: 0 gives 1, 3010 gives 2, 3 gives 3, and anything
                                // else gives 15 with the raw text as the description. Example: a
                                // timeout leaves 12 in IssueResult, which reports code 15 with
                                // description 12. ActionResult is not set on this path.
                                switch (sResult)
                                {
                                    case "0":
                                        strOtherCode = "1";
                                        break;
                                    case "3010":
                                        strOtherCode = "2";
                                        break;
                                    case "3":
                                        strOtherCode = "3";
                                        break;
                                    default:
                                        strOtherCode = "15";
                                        strOtherDescription = sResult;
                                        break;
                                }
                                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): strOtherCode = " + strOtherCode);
                            }
                        }
                        else
                        {
                            SFSession.ActionResult = FixableIssues.IssueResult.NoResultError;
                            LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Issue result = No Result Error");
                        }
                        // Runs on every status change. The two strings stay empty unless the
                        // switch above set them.
                        SFSession.addActionInfo(strOtherCode, strOtherDescription);

                        // Unboxing a missing ReportingEnabled property throws
                        // NullReferenceException. The catch then returns 1 and the session is not
                        // saved.
                        if ((bool)Application.Current.Properties["ReportingEnabled"] == true)
                        {
                            LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): SFSession.closeSaveSession() called.");
                            SFSession.closeSaveSession();
                        }
                        // Runs only inside the status-change branch, so when the status is
                        // unchanged, file permissions are left as they were.
                        csSettings.AddFileSecurityToProgramDataFiles();
                    }//Status change code Ceement.

                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): intReturnCode = " + intReturnCode);
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Exiting method.");
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CheckAndReportObjectResult(): Catch statement: " + e.Message);
                return 1;
            }
        }//Check and Report Object Result Method

        internal void CreateSendReport(int intResult, string strLaunchPoint)
        {
            // Sends one report with six properties at indexes 0 to 5, all of type a: the fixed
            // name DrariRix, this assembly's four-part version, 0, strLaunchPoint, a fixed
            // all-zero version text and intResult. A non-zero send result logs getSendError. Any
            // exception is dropped without a log entry.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateSendReport(): Entering method.");
                Reporting myReport = new Reporting();
                ApplicationData myAppData = new ApplicationData();
                // _Property is a value type: each local can be used only because all three of its
                // fields are assigned before it is passed to addProperty.
                _Property p0;
                p0.Value = "DrariRix";
                p0.Index = 0;
                p0.Type = "a";
                _Property p1;
                Version verVar = new Version(Assembly.GetExecutingAssembly().GetName().Version.ToString(4));
                p1.Value = verVar.ToString();
                p1.Index = 1;
                p1.Type = "a";
                _Property p2;
                p2.Value = 0.ToString();
                p2.Index = 2;
                p2.Type = "a";
                _Property p3;
                p3.Value = strLaunchPoint;
                p3.Index = 3;
                p3.Type = "a";
                _Property p4;
                string strGARRIRAVerNumber = "00.00.00.00";
                p4.Value = strGARRIRAVerNumber;
                p4.Index = 4;
                p4.Type = "a";
                _Property p5;
                p5.Value = intResult.ToString();
                p5.Index = 5;
                p5.Type = "a";
                myAppData.addProperty(p0);
                myAppData.addProperty(p1);
                myAppData.addProperty(p2);
                myAppData.addProperty(p3);
                myAppData.addProperty(p4);
                myAppData.addProperty(p5);
                int intSendReturnCode = myReport.sendReport(myAppData, 0);
                if (intSendReturnCode != 0)
                {
                    LogWrite.addEntry("App().CommonFunctions().CreateSendReport(): Reporting.getSendError() = " + myReport.getSendError());
                }
            }
            catch { }
        }//CreateSendReport method

        internal int PatchesPostponed(string[] strListPatches)
        {
            // For each item, reports the postpone outcome and then records it in HPSFupdate.xml
            // with type upgrade or patch, status postpone and result 7. Recording raises Attempts,
            // so an item postponed five times reaches 5 and is dropped from later detection lists.
            // Returns 0 whenever the loop finishes, since the summed report codes are not
            // returned, and 1 on an exception.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Entering method.");
                //Declare needed variables.
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = ""; ;
                int intReturnCode = 0;

                //Iterate through the applicable works to launch.
                for (int x = 0; (5 * x) < strListPatches.Length; x++)
                {
                    bool boolIsSoftPaq = false;
                    strPatchGUID = strListPatches[(5 * x)];
                    strPatchName = strListPatches[(5 * x) + 1];
                    strPatchSP = strListPatches[(5 * x) + 2];
                    strPatchFile = strListPatches[(5 * x) + 3];
                    string strPayloadVersion = strListPatches[(5 * x) + 4];
                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {//Is a SoftPAQ.
                        boolIsSoftPaq = true;
                    }

                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Patches Detected FOR loop: Index x = " + x.ToString());
                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Creating Ceement data.");
                    // The report runs before the status update, so a repeated postpone is compared
                    // with the stored postpone and is not reported again.
                    intReturnCode += CheckAndReportObjectResult(strListPatches, x, "postpone", "7"); //7 is the postpone status number.
                    LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Updating status log.");
                    if (boolIsSoftPaq)
                    {
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "postpone", "7");
                    }
                    else
                    {
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "postpone", "7");
                    }
                }
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().PatchPostponed(): Catch statement: " + e.Message);
                return 1;
            }
        }//PatchPostponed method

        internal int LaunchPatches(string[] strListPatches)
        {
            // Installs each item in strListPatches and records its outcome. Items at 5 or more
            // attempts are skipped; for the rest the installer file must exist, detection is
            // re-run, the installer is launched, and the result is reported and written to
            // HPSFupdate.xml. After the loop the Pending count is recomputed. Returns the sum of
            // the launch codes plus the pending-update code, so 0 means every launched item
            // returned 0; one 3010 and one 0 give 3010.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Entering method.");
                //Declare needed variables.
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";
                int intReturnCode = 0;


                //Iterate through the applicable works to launch.
                for (int x = 0; (5 * x) < strListPatches.Length; x++)
                {
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Patches Detected FOR loop: Index x = " + x.ToString());
                    strPatchGUID = strListPatches[(5 * x)];
                    strPatchName = strListPatches[(5 * x) + 1];
                    strPatchSP = strListPatches[(5 * x) + 2];
                    strPatchFile = strListPatches[(5 * x) + 3];
                    string strPayloadVersion = strListPatches[(5 * x) + 4];
                    bool boolIsSoftPaq = false;
                    string strExtractedPatchFilePath = "";

                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {//Is a SoftPAQ.
                        boolIsSoftPaq = true;
                    }
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString());
                    // VerifyAndMovePatchCabs extracted cab patches into Updater7\<SP>\, so the
                    // installer is the setup.exe there. Packages were copied whole into Updater7.
                    if (!boolIsSoftPaq)
                    {//Setup is a patch. Formulate file path for launch.
                        string strPatchFileExtractDestinationPath = strDrariRixPath + strPatchSP + "\\";
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": strPatchFileExtractDestinationPath = " + strPatchFileExtractDestinationPath);
                        strExtractedPatchFilePath = strPatchFileExtractDestinationPath + "setup.exe";
                    }
                    else
                    {//Setup is a softpaq. Formulate file path for launch.
                        // Substring keeps the leading slash, so a URL ending in /sp1.exe gives
                        // Updater7\/sp1.exe. Windows accepts the mixed separator, and
                        // VerifyAndMovePatchCabs trims the name the same way, so the copied file
                        // and this path agree.
                        strPatchFile = strPatchFile.Substring(strPatchFile.LastIndexOf('/'));
                        strExtractedPatchFilePath = strDrariRixPath + strPatchFile;
                    }
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": strExtractedPatchFilePath = " + strExtractedPatchFilePath);
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": Checking issue: " + strPatchGUID + " for retry count.");
                    int intRetry = ReturnRetryInfoFromXMLNode(strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": intRetry = " + intRetry.ToString());
                    // Items at 5 or more attempts are skipped with no report and no status change.
                    if (intRetry < 5)
                    {//The GUID retry information is less the 5. Continue with download and install.
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": Retry for issue is less than 5.");
                        LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": Checking for existance of extracted setup.exe.");
                        if (File.Exists(strExtractedPatchFilePath))
                        {//The setup.exe from cab or softpaq exists.  Launch the update.
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": File verified as exists.");
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": Doing object detection reconfirmation.");
                            // Re-detection costs another full detector run for each item. A false
                            // result skips the item silently, again without touching the status
                            // file.
                            bool boolFinalDetectVerify = ReconfirmObjects(strPatchGUID);

                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": boolFinalDetectVerify = " + boolFinalDetectVerify.ToString());
                            if (boolFinalDetectVerify)
                            {//Setup requirements ok.  Launch setup.exe to install patch.
                                int intLaunchPatchReturnCode = 0;
                                if (!boolIsSoftPaq)
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": File is a patch. Launching patch.");
                                    // Cab patches run with no arguments. Packages go through
                                    // launchSP, which adds its own silent switches.
                                    intLaunchPatchReturnCode = launchEXE(strExtractedPatchFilePath, "");
                                    }
                                else
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": File is a SoftPAQ. Launching SoftPAQ.");
                                    intLaunchPatchReturnCode = launchSP(strExtractedPatchFilePath, "");
                                }
                                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": intLaunchPatchReturnCode = " + intLaunchPatchReturnCode.ToString());
                                // Every launch code is added, failures included, so the method's
                                // return is non-zero whenever any item did not return 0.
                                intReturnCode += intLaunchPatchReturnCode;
                                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": intReturnCode = " + intReturnCode);

                                //Check for return code of success/pass.
                                if (intLaunchPatchReturnCode == 0)
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + " launched succesfully.");
                                    // IssueResult is overwritten before the report, replacing
                                    // whatever launchSP stored.
                                    Application.Current.Properties["IssueResult"] = "SuccessNoReboot";
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, x, "pass", "0");
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". intReturnCode = " + intReturnCode);
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                }
                                else if (intLaunchPatchReturnCode == 3010)
                                {
                                    // 3010 is treated as a successful install that asks for a
                                    // restart: it is recorded as pass with result 3010 and
                                    // followed by a reboot request.
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + " launched succesfully.");
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + " . Request for reboot made.  Updating status log.");
                                    Application.Current.Properties["IssueResult"] = "SuccessReboot";
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, x, "pass", "3010");
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". intReturnCode = " + intReturnCode);
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "pass", intLaunchPatchReturnCode.ToString());
                                    }
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Calling DORDALIO reboot.");
                                    // The reboot request is sent from inside the loop, so later
                                    // items still launch after it. Its return code is ignored.
                                    callDORDALIOReboot();
                                }
                                else
                                {
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + " error occured.  Return code = " + intLaunchPatchReturnCode + "Updating status log.");
                                    // Any other code, including 12 for a timeout and 98902 or
                                    // 98903 from the launchers, is stored as raw text. It is
                                    // reported through the default branch of
                                    // CheckAndReportObjectResult.
                                    Application.Current.Properties["IssueResult"] = intLaunchPatchReturnCode.ToString();
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Creating Ceement data.");
                                    CheckAndReportObjectResult(strListPatches, x, "fail", intLaunchPatchReturnCode.ToString());
                                    LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": " + strPatchGUID + ". Updating status log.");
                                    if (boolIsSoftPaq)
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "upgrade", "fail", intLaunchPatchReturnCode.ToString());
                                    }
                                    else
                                    {//update the status file; modify the attempts and status information
                                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", intLaunchPatchReturnCode.ToString());
                                    }
                                }
                            }
                        }
                        else
                        {//The setup.exe from cab or softpaq does not exists.  Update the status file.
                            LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): FOR loop: Index " + x.ToString() + ": Patch file does not exist.");
                            // A missing installer is recorded as a failure with result 98900 and
                            // type patch, even for packages. No report is sent, but Attempts still
                            // goes up.
                            Application.Current.Properties["IssueResult"] = "CabExtractFail";
                            AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", "98900");
                        }
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Exiting FOR loop.");

                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): All patches executed.");
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Calling UpdateGARRIRAUpdateFilePendingStatus() method.");
                // Runs once after every item has been handled, so Pending reflects the results
                // just written.
                intReturnCode += UpdateGARRIRAUpdateFilePendingStatus();
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): intReturnCode = " + intReturnCode);

                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Exiting method.");
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().LaunchPatches(): Catch statement = " + e.Message);
                return 1;
            }
        }//LaunchPatches Method

        //This method controls reboot request for DORDALIO.
        internal int callDORDALIOReboot()
        {
            // Starts GARRIRA.exe from csSettings' main application path with /Reboot and returns 0
            // without waiting. Returns 1 when the file is missing or the start fails. The path is
            // joined with no separator added, so the file is found only when getMainAppPath ends
            // with one.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().callDORDALIOReboot(): Entering method.");
                string strHPSFpath = SFSettings.getMainAppPath() + "GARRIRA.exe";
                if (File.Exists(strHPSFpath))
                {
                    System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                    System.Diagnostics.Process GARRIRA = new System.Diagnostics.Process();
                    info.FileName = strHPSFpath;
                    info.Arguments = "/Reboot";
                    GARRIRA.StartInfo = info;
                    GARRIRA.Start();
                    return 0;
                }
                return 1;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().callDORDALIOReboot(): Catch statement = " + ex.Message);
                return 1;
            }
        }//callDORDALIOReboot Method

        internal int downloadVerifyExtractCabFile(string strCabFile, string strServerLocation)
        {
            // Downloads strCabFile from the server into TEMP, then verifies, copies and extracts
            // it into the Updater7 folder. Returns the download code plus the verify-and-move
            // code, so 0 means both succeeded. Verification runs whatever the download returned,
            // so a file of the same name left in TEMP by an earlier run is processed too.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strServerLocation = " + strServerLocation);

                int intReturnCode = 0;
                int intDownloadHPSFfixEXECabReturnCode = DownloadCabFile(strCabFile, strServerLocation);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intDownloadHPSFfixEXECabReturnCode = " + intDownloadHPSFfixEXECabReturnCode.ToString());

                //Verify and move cab into PD\Resource directory and verify file as HP signed.
                //Uses verification of files in Temp and moves them into PD resource directory.
                int intVerifyAndMoveCabFileReturnCode = VerifyAndMoveCabFile(strCabFile);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intVerifyAndMoveCabFileReturnCode = " + intVerifyAndMoveCabFileReturnCode.ToString());

                //Check for patch in PD\Resource directory.
                string strCabFileDestinationPath = strDrariRixPath + strCabFile;
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strCabFileDestinationPath = " + strCabFileDestinationPath);
                // This path and the destination path above are only written to the log;
                // VerifyAndMoveCabFile builds its own paths.
                string strDrariRixPathStripped = strDrariRixPath.Substring(0, strDrariRixPath.Length - 1);
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): strDrariRixPathStripped = " + strDrariRixPathStripped);
                intReturnCode = intDownloadHPSFfixEXECabReturnCode + intVerifyAndMoveCabFileReturnCode;
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): intReturnCode = " + intReturnCode.ToString());

                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Exiting method.");
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().downloadVerifyExtractCabFile(): Catch statement: e = " + e.Message.ToString());
                return 1;
            }

        }//downloadVerifyExtractCabFile Method

        //This method accepts a cab file, then utilizes unzip to extract files to a defined location.
        internal int launchUnzip(string strCabFilePath, string strTargetBasePath, string strTargetFolder, string args)
        {
            // Works like launchCabarc but takes unzip.exe from the Updater7 folder, and when
            // strTargetFolder is empty it creates strTargetBasePath itself. The tool still
            // receives strTargetBasePath + strTargetFolder with no separator, so a non-empty
            // folder needs a base path ending in a backslash. Returns 0 once unzip exits, whatever
            // its exit code, and 1 otherwise.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strCabFilePath = " + strCabFilePath);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetBasePath = " + strTargetBasePath);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetFolder = " + strTargetFolder);
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): args = " + args);
                if (File.Exists(strCabFilePath))
                {
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Launch path exists.");
                    string strDestinationPath = "";

                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strTargetFolder = " + strTargetFolder);

                    if (strTargetFolder == "")
                    {
                        strDestinationPath = strTargetBasePath;
                    }
                    else
                    {
                        strDestinationPath = strTargetBasePath + strTargetFolder + "\\";
                    }
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strDestinationPath = " + strDestinationPath);

                    if (!Directory.Exists(strDestinationPath))
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Destination path \"" + strDestinationPath + "\" does not exists. Creating directory.");
                        Directory.CreateDirectory(strDestinationPath);
                    }
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Preparing CAB signature verification.");
                    int hpSigVerified = verifyHPSignature(strCabFilePath);
                    if (hpSigVerified == 0)
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB signature verified.");
                        string strExtractEXEpath = strDrariRixPath + "unzip.exe";
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): strUnzipEXEpath = " + strExtractEXEpath);
                        System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                        System.Diagnostics.Process exe = new System.Diagnostics.Process();
                        info.FileName = strExtractEXEpath;
                        info.Arguments = "-qq \"" + strCabFilePath + "\" -d \"" + strTargetBasePath + strTargetFolder + "\"";
                        info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                        info.CreateNoWindow = true;
                        exe.StartInfo = info;
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Arguments = " + info.Arguments);
                        exe.Start();
                        exe.WaitForExit();
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB succesfully extracted. Exiting method.");
                        return 0;
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB signature verification failed.  Exiting method.");
                        return 1;
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().launchUnzip(): CAB not found. Exiting method.");
                    return 1;
                }
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().launchUnzip(): Error occurred e = " + e.Message.ToString());
                return 1;
            }
        }//launchUnzip method


        internal int VerifyAndMoveCabFile(string strCabFile)
        {
            // Takes strCabFile from TEMP, checks its signature, copies it into Updater7 and
            // extracts it there. Returns the summed codes. A file missing from TEMP returns 0,
            // because nothing is added on that path. A failed signature check returns 1 and
            // nothing is copied.
            try
            {
                int intReturnCode = 0;
                string strTempFilePath = tempdir + "\\" + strCabFile;
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): strTempFilePath = " + strTempFilePath);
                if (File.Exists(strTempFilePath))
                {//File exists in temp from download. Verify trust and move where needed for further processing.
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): File exist check in TEMP directory passed.");
                    int intVerifyHPSignatureReturnCode = verifyHPSignature(strTempFilePath);
                    intReturnCode += intVerifyHPSignatureReturnCode;
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): intVerifyHPSignatureReturnCode = " + intVerifyHPSignatureReturnCode.ToString());
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): intReturnCode = " + intReturnCode.ToString());

                    if (intVerifyHPSignatureReturnCode == 0)
                    {//File is HP signed. Continue with CAB processing.
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Entering section.");
                        string strPatchFileDestinationPath = strDrariRixPath + strCabFile;
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: strPatchFileDestinationPath = " + strPatchFileDestinationPath);
                        //Copy the patch to the dest dir.
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Copying file from temp to programdata directory.");
                        intReturnCode += CopyExe2ToDir(strTempFilePath, strPatchFileDestinationPath);
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intReturnCode = " + intReturnCode.ToString());
                        //Extract from CAB and continue with verifications and installations.
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: Using CabArc extracting CAB file = " + strCabFile);
                        // TrimEnd plus an empty folder makes the unzip destination the Updater7
                        // folder itself, so the cab's files land next to the other resources.
                        // launchCabarc's directory check adds the backslash back.
                        int intExtractCAB = launchCabarc(strPatchFileDestinationPath, strDrariRixPath.TrimEnd('\\'), "", "");
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intExtractCAB = " + intExtractCAB.ToString());
                        intReturnCode += intExtractCAB;
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): HP Signature verified section: intReturnCode = " + intReturnCode.ToString());
                    }
                }
                else
                {
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): File exist check in TEMP directory failed.");
                }
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMoveCabFile(): Catch statement = " + e.Message);
                return 1;
            }
        }//VerifyAndMoveCabFile Method

        internal int DownloadCabFile(string strCabFile, string strServerLocation)
        {
            // Builds the server path from the host, PLID, Resources,
            // GlobalDataClass.UpdaterServerDirectory and strCabFile, then returns downloadFile's 0
            // or 1. The file lands in TEMP under the same name.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Entering method.");
                //Initialize variables.
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Initializing patch data for XML document.");
                string strPLID = getPLID();
                string strServerFile = "";

                int intReturnCode = 0;
                //Utilize URL to prepare to download file.
                strServerFile = "http://" + strServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + strPLID + "/Resources/" + GlobalDataClass.UpdaterServerDirectory + "/" + strCabFile;

                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strCabFile = " + strCabFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strServerLocation = " + strServerLocation);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): strServerFile = " + strServerFile);

                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Calling downloadFile method for cab file.");
                int intCabFileDownloadReturnCode = downloadFile(strServerFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): intCabFileDownloadReturnCode = " + intCabFileDownloadReturnCode.ToString());

                intReturnCode += intCabFileDownloadReturnCode;
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): intReturnCode = " + intReturnCode.ToString());
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Exiting method. intReturnCode = " + intReturnCode);
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadCabFile(): Catch statement = " + e.Message);
                return 1;
            }
        }//DownloadCabFile Method

        internal int VerifyAndMovePatchCabs(string[] strListPatches)
        {
            // For each item: find the downloaded file in TEMP, check its signature, copy it into
            // Updater7 and, for cab patches, extract it into Updater7\<SP>. Returns the summed
            // codes. A missing file sets IssueResult to SoftPAQNotInTemp and records a fail with
            // result 98886. A failed signature check only adds 1 to the return and writes no
            // status entry.
            try
            {
                //Declare needed variables.
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";
                int intReturnCode = 0;

                //Iterate through the applicable works to launch.
                for (int x = 0; (5 * x) < strListPatches.Length; x++)
                {
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index x = " + x.ToString());
                    strPatchGUID = strListPatches[(5 * x)];
                    strPatchName = strListPatches[(5 * x) + 1];
                    strPatchSP = strListPatches[(5 * x) + 2];
                    strPatchFile = strListPatches[(5 * x) + 3];
                    string strPayloadVersion = strListPatches[(5 * x) + 4];
                    bool boolIsSoftPaq = false;
                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {//Is a SoftPAQ.
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): Patches Detected FOR loop: Index x = " + x.ToString() + ": FTP SoftPAQ path detected");
                        // Keeps the leading slash: tempdir + \ + /sp1.exe resolves to the file
                        // that downloadFile saved as %TEMP%\sp1.exe, because Windows treats the
                        // doubled separator as one.
                        string strSoftPAQ = strPatchFile.Substring(strPatchFile.LastIndexOf('/'));
                        boolIsSoftPaq = true;
                        strPatchFile = strSoftPAQ;
                    }

                    // For cab patches the fourth field is a bare file name, so this is the same
                    // TEMP path that downloadFile derived from the server path.
                    string strTempFilePath = tempdir + "\\" + strPatchFile;
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": strPatchGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": strPatchName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": strPatchSP = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": strPatchFile = " + strPatchFile);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": strTempFilePath = " + strTempFilePath);
                    LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": boolIsSoftPAQ = " + boolIsSoftPaq.ToString());
                    if (File.Exists(strTempFilePath))
                    {//File exists in temp from download. Verify trust and move where needed for further processing.
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": File exist check in TEMP directory passed.");
                        int intVerifyHPSignatureReturnCode = verifyHPSignature(strTempFilePath);
                        intReturnCode += intVerifyHPSignatureReturnCode;
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": intVerifyHPSignatureReturnCode = " + intVerifyHPSignatureReturnCode.ToString());
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": intReturnCode = " + intReturnCode.ToString());

                        if (intVerifyHPSignatureReturnCode == 0)
                        {//File is HP signed. Either continue with CAB processing or SoftPAQ processing.
                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: Entering section.");
                            // Packages keep their leading slash here too, so the copy goes to
                            // Updater7\/sp1.exe, the path LaunchPatches builds.
                            string strPatchFileDestinationPath = strDrariRixPath + strPatchFile;
                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: strPatchFileDestinationPath = " + strPatchFileDestinationPath);
                            //Copy the patch to the dest dir.
                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: Copying file from temp to programdata directory.");
                            intReturnCode += CopyExe2ToDir(strTempFilePath, strPatchFileDestinationPath);
                            LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: intReturnCode = " + intReturnCode.ToString());

                            if (boolIsSoftPaq)
                            {//Is a SoftPaq. No extraction.
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: SoftPAQ detected.  No extraction required.");
                            }
                            else
                            {//Is not a SoftPaq. Extract from CAB and continue with verifications and installations.
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: Using CabArc extracting CAB file = " + strPatchFile);
                                // Each patch is extracted into its own SP-named subfolder, which
                                // is where LaunchPatches later looks for setup.exe.
                                int intExtractCAB = launchCabarc(strPatchFileDestinationPath, strDrariRixPath, strPatchSP, "");
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: intExtractCAB = " + intExtractCAB.ToString());
                                intReturnCode += intExtractCAB;
                                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": HP Signature verified section: intReturnCode = " + intReturnCode.ToString());
                            }
                        }
                    }
                    else
                    {
                        LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): FOR loop: Index " + x.ToString() + ": File exist check in TEMP directory failed.");
                        Application.Current.Properties["IssueResult"] = "SoftPAQNotInTemp";
                        // Recorded as type patch even for packages, and Attempts goes up, so after
                        // five such misses in a row the item is retired.
                        AddModifyXMLStatusFile(strPatchGUID, strPatchName, strPatchSP, "patch", "fail", "98886");
                    }
                }
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().VerifyAndMovePatchCabs(): Catch statement = " + e.Message);
                return 1;
            }
        }//VerifyAndMovePatchCabs Method

        internal int DownloadPatchFiles(string[] strListPatches, string strServerLocation)
        {
            // Downloads every item to TEMP: packages by the full URL in their fourth field, cab
            // patches by name from the server's resource folder. Returns the number of failed
            // downloads, since each downloadFile call gives 0 or 1. A failure is reported with
            // status fail but not written to HPSFupdate.xml, so it does not raise Attempts.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Entering method.");
                //Initialize variables.
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Initializing patch data for XML document.");
                string strPatchGUID = "";
                string strPatchName = "";
                string strPatchSP = "";
                string strPatchFile = "";
                string strPLID = getPLID();
                string strServerFile = "";

                int intReturnCode = 0;

                //Iterate through the applicable works to launch.
                for (int x = 0; (5 * x) < strListPatches.Length; x++)
                {
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + x.ToString());
                    strPatchGUID = strListPatches[(5 * x)];
                    strPatchName = strListPatches[(5 * x) + 1];
                    strPatchSP = strListPatches[(5 * x) + 2];
                    strPatchFile = strListPatches[(5 * x) + 3];
                    string strPayloadVersion = strListPatches[(5 * x) + 4];
                    // Same http or ftp substring test as the other loops, so every step agrees on
                    // which items are packages.
                    if (strPatchFile.ToLower().Contains("http") || strPatchFile.ToLower().Contains("ftp"))
                    {//Setup is a SoftPAQ with a full URL.
                        LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + x.ToString() + ": FTP SoftPAQ path detected");
                        strServerFile = strPatchFile;
                    }
                    else
                    {//Setup is to be downloaded from site.
                        LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index x = " + x.ToString() + ": Patch file name detected");
                        // Cab patches come from the same server folder as HPSFversion.xml, joined
                        // from the host, PLID, Resources and
                        // GlobalDataClass.UpdaterServerDirectory.
                        strServerFile = "http://" + strServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + strPLID + "/Resources/" + GlobalDataClass.UpdaterServerDirectory + "/" + strPatchFile;
                    }

                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strPatchGUID = " + strPatchGUID);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strPatchName = " + strPatchName);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strPatchSP = " + strPatchSP);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strPatchFile = " + strPatchFile);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strPayloadVersion = " + strPayloadVersion);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strServerLocation = " + strServerLocation);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": strServerFile = " + strServerFile);

                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": Calling downloadFile method for patch file.");
                    int intPatchFileDownloadReturnCode = downloadFile(strServerFile);
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": intPatchFileDownloadReturnCode = " + intPatchFileDownloadReturnCode.ToString());

                    //Check return code and log issue.
                    if (intPatchFileDownloadReturnCode != 0)
                    {
                        // The report compares against the stored status and reads IssueResult as
                        // earlier steps left it; downloadFile does not set it.
                        CheckAndReportObjectResult(strListPatches, x, "fail", "3");
                    }

                    intReturnCode += intPatchFileDownloadReturnCode;
                    LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Patches Detected FOR loop: Index " + x.ToString() + ": intReturnCode = " + intReturnCode.ToString());
                }
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Exiting method. intReturnCode = " + intReturnCode);
                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadPatchFiles(): Catch statement = " + e.Message);
                return 1;
            }
        }//DownloadPatchFiles Method

        internal int UpdateGARRIRAUpdateFilePendingStatus()
        {
            // Counts the UPDATE entries whose Status is fail, cancel or postpone and whose
            // Attempts is still under 5. It stores that count in Pending and the current time in
            // LastCheck, saves, and sends the no-pending message when the count is 0. Example:
            // entries fail at 2 attempts, pass at 1 and postpone at 5 give Pending 1. A missing
            // file, or a missing Pending or LastCheck child, returns 1 before anything is saved.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Entering method.");
                //Determine whether the DrariRix is needed in addition to setup.exes.
                int intPendingActionCount = 0;
                //Load xml file containing detection results.
                XmlDocument xDoc = new XmlDocument();
                string strXMLfilePath = strDrariRixPath + "HPSFupdate.xml";
                // Used as a child element name, so this reads each UPDATE entry's Status child,
                // not the root element.
                string strTargetNodePath = "Status";

                DateTime dtStart = DateTime.Now;
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Loading XML file: " + strXMLfilePath);
                xDoc.Load(strXMLfilePath);
                XmlNodeList xNodes = xDoc.SelectNodes("/Status/UPDATE");
                foreach (XmlNode xNode in xNodes)
                {
                    //Check return result.  If not successful.
                    string nodeValue = xNode[strTargetNodePath].InnerText;
                    if (nodeValue == "fail" || nodeValue == "cancel" || nodeValue == "postpone")
                    {//Update has failed or user eccabled skipping after failure.
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): fail, cancel, or postpone status found.");
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Checking Attempts information.");
                        //Reference Guid
                        string strRefGUID = xNode["GUID"].InnerText;
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): strRefGUID = " + strRefGUID);
                        //Retrieve attempts information.
                        int intActionAttemptCount = ReturnRetryInfoFromXMLNode(strRefGUID);
                        LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intActionAttemptCount = " + intActionAttemptCount.ToString());
                        if (intActionAttemptCount < 5)
                        {//Since update failed and retry is less than 5 count it as pending.
                            intPendingActionCount += 1;
                            LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Retry of pending action less than 5. Incrementing pending count.");
                            LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intPendingActionCount = " + intPendingActionCount.ToString());
                        }
                    }
                }
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Exiting XML navigation FOR loop.");
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Final value for intPendingActionCount = " + intPendingActionCount.ToString());
                //Now update the HPSFupdate.xml "pending" and "lastcheck" node values
                xNodes = xDoc.SelectNodes("/Status");
                foreach (XmlNode xNode in xNodes)
                {//Found the updated node.  Do the modify.
                    // Both children must already exist, as CreateXMLStatusFile and
                    // CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate create them;
                    // otherwise the assignment throws.
                    xNode["Pending"].InnerText = intPendingActionCount.ToString();
                    xNode["LastCheck"].InnerText = dtStart.ToString("yyyyMMdd:HHmmss");
                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Updated Pending node with final intPendingActionCount.");
                }
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): intPendingActionCount = " + intPendingActionCount.ToString());
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): dtStart = " + dtStart.ToString("yyyyMMdd:HHmmss"));
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Committing XML Modification to XML file.");
                xDoc.Save(strXMLfilePath);
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Check for Pending count 0.");
                // The message is sent only when nothing is left pending. A non-zero count sends
                // nothing here.
                if (intPendingActionCount == 0)
                {//No more pending updates. Tell the messenger.
                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Pending count 0: Preparing to call WCF call to messenger.");
                    LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Pending count 0: Preparing to call AllPendingTaskComplete() method.");
                    AllPendingUpdatesPatchesComplete();
                }
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Exiting method.");
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().UpdateGARRIRAUpdateFilePendingStatus(): Catch statement = " + e.Message);
                return 1;
            }
        }//UpdateGARRIRAUpdateFilePendingStatus Method

        internal void AllPendingUpdatesPatchesComplete()
        {
            // Thin wrapper. SendNoPendingUpdatesMessage already swallows its own errors, so this
            // catch only sees failures from the logging calls.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Entering section.");

                SendNoPendingUpdatesMessage();
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Execution successful.");
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Catch statement = " + e.Message);
                LogWrite.addEntry("App().CommonFunctions().AllPendingUpdatesPatchesComplete(): Catch statement: No error being passed back to rest of execution.");
            }
        }//AllPendingUpdatesPatchesComplete Method

        internal int DownloadHPSFfixEXE()
        {
            // Downloads HPSFfix.exe from the server into TEMP, checks its signature, and copies it
            // into Updater7 only if that check passes. Returns the sum of the download, verify and
            // copy codes, 0 to 3. The signature check runs even after a failed download, so an
            // older HPSFfix.exe left in TEMP can still be verified and copied.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Entering method.");
                int intReturnCode = 0;
                string strServerLocation = getServerAddress();
                // This is where downloadFile stores the file, since the server path ends in
                // HPSFfix.exe.
                string strHPSFfixEXETempPath = tempdir + "\\HPSFfix.exe";
                string strHPSFfixEXEResourcePath = strDrariRixPath + "HPSFfix.exe";
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Gettting PLID.");
                string strPLID = getPLID();
                string strFile = "HPSFfix.exe";
                string strHPSFfixEXEServerPath = "http://" + strServerLocation + "/hpapps/OnlineDiag/ActiveCheck/" + strPLID + "/Resources/" + GlobalDataClass.UpdaterServerDirectory + "/" + strFile;
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strPLID = " + strPLID);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strFile = " + strFile);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): strHPSFfixEXEServerPath = " + strHPSFfixEXEServerPath);
                //Call to download new HPSFfix into temp directory.
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Download new HPSFfix into %temp% directory.");
                intReturnCode += downloadFile(strHPSFfixEXEServerPath);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Verifying HP signature for file: " + strHPSFfixEXETempPath);
                int intVerifyHPSFfixEXE = verifyHPSignature(strHPSFfixEXETempPath);
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): intVerifyHPSFfixEXE = " + intVerifyHPSFfixEXE.ToString());
                intReturnCode += intVerifyHPSFfixEXE;
                // Only a verified file is copied; an unverified one stays in TEMP.
                if (intVerifyHPSFfixEXE == 0)
                {//Copy the EXE from Temp to PD resource directory.
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: Copying HPSFfix.exe from TEMP to Resource directory.");
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: strHPSFfixEXETempPath = " + strHPSFfixEXETempPath);
                    LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): File verified: strHPSFfixEXEResourcePath = " + strHPSFfixEXEResourcePath);
                    intReturnCode += CopyExe2ToDir(strHPSFfixEXETempPath, strHPSFfixEXEResourcePath);
                }
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Leaving method.");

                return intReturnCode;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().DownloadHPSFfixEXE(): Catch statement: Returning 1. e = " + e.Message);

                return 1;
            }

        }//DownloadHPSFfixEXE Method

        internal void SendPendingUpdatesMessage()
        {
            // Tells the messenger that updates are pending by sending 1. Every error is swallowed
            // without a log entry.
            try
            {
                var messenger = new MessengerCommunicator();
                messenger.SetUpdateMessage(1);
            }
            catch{}
        }//SendPendingUpdatesMessage Method.

        internal void SendNoPendingUpdatesMessage()
        {
            // Sends 0 for no pending updates. Errors are swallowed without a log entry.
            try
            {
                var messenger = new MessengerCommunicator();
                messenger.SetUpdateMessage(0);
            }
            catch{}
        }//SendNoPendingUpdatesMessage Method.
        internal bool IsDORDALIOIdle()
        {
            // Any failure to reach the other process returns false, so callers treat it as busy.
            try
            {
                DORDALIOCommunicator dordalioComm = new DORDALIOCommunicator();
                return dordalioComm.IsIdle();
            }
            catch
            {
                return false;
            }
        }

        internal void DORDALIOSafeClose()
        {
            // Asks for an orderly close. Failures are ignored and the caller gets no indication of
            // them.
            try
            {
                DORDALIOCommunicator dordalioComm = new DORDALIOCommunicator();
                dordalioComm.CloseSafely();
            }
            catch
            {

            }
        }

        internal int startTask(string strTask, string strTaskPath)
        {
            // Runs the scheduled task strTaskPath\strTask through schtasks /run; for example,
            // HPSFfix under \MellaDor\IXVEVO Support Assistant becomes /run /TN "\MellaDor\IXVEVO
            // Support Assistant\HPSFfix". schtasks returns once it has asked the scheduler to
            // start the task, not when the task ends. Its exit code is not read, so 0 only means
            // schtasks itself ran.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().startTask(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().startTask(): strTask = " + strTask);
                LogWrite.addEntry("App().CommonFunctions().startTask(): strTaskPath = " + strTaskPath);
                System.Diagnostics.Process exe = new System.Diagnostics.Process();
                string strPatchLaunchTask = "/run /TN \"" + strTaskPath + "\\" + strTask + "\"";
                System.Diagnostics.ProcessStartInfo info = new System.Diagnostics.ProcessStartInfo();
                info.FileName = windir + "\\System32\\schtasks";
                info.Arguments = strPatchLaunchTask;
                info.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                info.CreateNoWindow = true;
                exe.StartInfo = info;
                exe.Start();
                exe.WaitForExit();
                LogWrite.addEntry("App().CommonFunctions().startTask(): Task execution successful. Exiting method.");
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().startTask(): Catch statement = " + e.Message);
                return 1;
            }
        }//end of function: startTask

        internal int CreateGeneralTask(string strTaskName, string strTaskPath, string strTaskDescription, string strFilePath, string strTaskFlag, bool boolIsSilent)
        {
            // Creates a logon-triggered task whose start boundary is one hour before now,
            // formatted by getLocalizedDateString, so the trigger is already in effect at the next
            // logon. Returns 0 once createTask returns and 1 on any exception, including a null
            // string argument, whose ToString call in the log lines throws.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strName = " + strTaskName.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskPath = " + strTaskPath.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strDescription = " + strTaskDescription.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strFilePath = " + strFilePath.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskFlag = " + strTaskFlag.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): boolIsSilent = " + boolIsSilent.ToString());

                DateTime dtStart = getLocalizedDate();
                Scheduler scheduler = new Scheduler();
                dtStart = dtStart.AddHours(-1);
                string strLocalizedDate = getLocalizedDateString(dtStart);
                scheduler.createTask(true, strTaskName, strTaskPath, strTaskDescription, strLocalizedDate, 0, TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON,
            strFilePath, strTaskFlag);
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): Catch statement = " + e.Message);
                return 1;
            }
        }//CreateTaskGeneral

        internal int CheckCreateDrariRixTask()
        {
            // Creates the Update Check task only when it does not exist yet; an existing task is
            // left as it is. Returns 0 in both cases and 1 on an exception.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CheckCreateDrariRixTask(): Entering method.");
                Scheduler scheduler = new Scheduler();
                string strTaskFolder = "\\MellaDor\\IXVEVO Support Assistant";
                String strTaskName = "Update Check";

                bool GARRIRAUpdateTaskExists = scheduler.doesTaskExist(strTaskFolder, strTaskName);

                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strName = " + strTaskName.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskFolder = " + strTaskFolder.ToString());
                LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): GARRIRAUpdateTaskExists = " + GARRIRAUpdateTaskExists.ToString());
                if (GARRIRAUpdateTaskExists == false)
                {
                    LogWrite.addEntry("App().CommonFunctions().CheckCreateDrariRixTask(): No scheduled task found creating task.");
                    DateTime dtStart = getLocalizedDate();
                    // Moves the start to yesterday, then to a random hour while keeping the
                    // minutes and seconds. At 14:37:10 with a random 9, AddHours(9 - 14) makes the
                    // start 09:37:10 on the previous day, so it is always in the past.
                    dtStart = dtStart.AddDays(-1);
                    Random rand = new Random();
                    int intHour = rand.Next(7, 22); //Between 7 and 21.
                    dtStart = dtStart.AddHours(intHour - dtStart.Hour);
                    string strDescription = "Check for updates to HP Support Assistant";
                    var strFilePath = strDrariRixPath + "DrariRix.exe";
                    var strTaskFlag = "/draririx";
                    string strLocalizedDate = getLocalizedDateString(dtStart);
                    LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strDescription = " + strDescription.ToString());
                    LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strFilePath = " + strFilePath.ToString());
                    LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strStart = " + strLocalizedDate.ToString());
                    LogWrite.addEntry("App().CommonFunctions().CreateTaskGeneral(): strTaskFlag = " + strTaskFlag.ToString());
                    scheduler.createTask(true, strTaskName, strTaskFolder, strDescription, strLocalizedDate, 0, TaskScheduler._TASK_TRIGGER_TYPE2.TASK_TRIGGER_LOGON,
                 strFilePath, strTaskFlag);

                }
                return 0;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().CheckCreateDrariRixTask(): Catch statement = " + e.Message);
                return 1;
            }
        }//end of function: CheckCreateDrariRixTask

        internal DateTime getLocalizedDate()
        {
            // A DateTime carries no culture, so every branch returns the local current time; the
            // format information passed to Convert.ToDateTime does not change the value. The ar
            // branch rebuilds the value from its fields, which drops fractions of a second.
            DateTime formattedDateTime;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Entering method.");
                if (System.Threading.Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar"))
                {
                    var tempDateTime = Convert.ToDateTime(DateTime.Now);
                    System.Globalization.DateTimeFormatInfo usTimeFormat = new System.Globalization.CultureInfo("en-US", false).DateTimeFormat;
                    formattedDateTime = Convert.ToDateTime(new DateTime(tempDateTime.Year, tempDateTime.Month, tempDateTime.Day, tempDateTime.Hour, tempDateTime.Minute, tempDateTime.Second), usTimeFormat);
                    LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): FormattedDateTime = " + formattedDateTime.ToString());
                    return formattedDateTime;
                }
                formattedDateTime = Convert.ToDateTime(DateTime.Now, new System.Globalization.CultureInfo("en-US"));
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): FormattedDateTime = " + formattedDateTime.ToString());
                return formattedDateTime;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Catch statement e = " + e.Message);
                formattedDateTime = Convert.ToDateTime(DateTime.Now, new System.Globalization.CultureInfo("en-US"));
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDate(): Catch statement FormattedDateTime = " + formattedDateTime.ToString());
                return formattedDateTime;
            }
        }//getLocalizedDate function

        internal string getLocalizedDateString(DateTime dt)
        {
            // Formats with en-US, so the Gregorian calendar and Western digits are used even when
            // the current culture uses a different calendar. HH is a 24-hour hour, so 2:05:09 PM
            // appears as T14:05:09. The catch falls back to dt.Date, so its result always ends in
            // T00:00:00.
            string strResult;
            try
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): Entering method.");
                if (System.Threading.Thread.CurrentThread.CurrentCulture.ToString().StartsWith("ar"))
                {
                    System.Globalization.DateTimeFormatInfo usTimeFormat = new System.Globalization.CultureInfo("en-US", false).DateTimeFormat;
                    strResult = dt.ToString("yyyy-MM-ddTHH:mm:ss", usTimeFormat);
                    LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);
                    return strResult;
                }
                strResult = dt.ToString("yyyy-MM-ddTHH:mm:ss", new System.Globalization.CultureInfo("en-US"));
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);
                return strResult;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): Catch statement. e = " + e.Message);
                strResult = dt.Date.ToString("yyyy-MM-ddTHH:mm:ss", new System.Globalization.CultureInfo("en-US"));
                LogWrite.addEntry("App().CommonFunctions().getLocalizedDateString(): strResult = " + strResult);
                return strResult;
            }
        }//getLocalizedDateString function

        internal string getUsername()
        {
            try
            {
                LogWrite.addEntry("App().CommonFunctions().getUsername(): Entering method.");
                string strUserName = "";
                string strCombinedUserNameDomain = "";
                System.Management.ObjectQuery query = new System.Management.ObjectQuery("SELECT * FROM Win32_ComputerSystem");
                System.Management.ManagementObjectSearcher managementSearch = new System.Management.ManagementObjectSearcher(query);
                System.Management.ManagementObjectCollection objCollection = managementSearch.Get();
                foreach (System.Management.ManagementObject obj in objCollection)
                {
                    strCombinedUserNameDomain = obj["UserName"].ToString();
                    strUserName = strCombinedUserNameDomain.Substring(strCombinedUserNameDomain.LastIndexOf('\\') + 1);
                    LogWrite.addEntry("App().CommonFunctions().getUsername(): strUserName = " + strUserName);
                    return strUserName;
                }
                LogWrite.addEntry("App().CommonFunctions().getUsername(): No user name found. Return NULL");
                return "NULL";
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().getUsername(): Catch statement = " + e.Message);
                return "NULL";
            }
        }//getUsername function

        //This method creates a backup of the PLID.
        internal int createPLIDBackup()
        {
            // Copies the current PLID into the PLIDBackup value under
            // MellaDor\HPActiveSupport\HPSFupgrade and returns SoftwareRegistryWriter's 0 or 1.
            // getPLID itself falls back to that backup, so when the primary value is missing this
            // rewrites the backup with its own value, and when both are missing it stores "".
            try
            {
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Entering method.");
                string strPLID = getPLID();
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): strPLID = " + strPLID);
                int intPLIDWriteResult = SoftwareRegistryWriter("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup", strPLID);

                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): intPLIDWriteResult = " + intPLIDWriteResult);
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Exiting method.");
                return intPLIDWriteResult;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().createPLIDBackup(): Catch statement = " + e.Message);
                return 1;
            }
        }//createPLIDBackup Method.

        //This method gets the PLID, falling back to the PLID backup.
        internal string getPLID()
        {
            LogWrite.addEntry("App().CommonFunctions().getPLID():Entering method.");
            try
            {
                // Reads the primary ProductLine value and falls back to PLIDBackup when it comes
                // back as "". If both are missing the result is "", which the server paths then
                // carry as an empty segment.
                string strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\ProductLine");
                if (strReadPLIDRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLID(): Registry Key value unreadable.");
                    strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup");
                    LogWrite.addEntry("App().CommonFunctions().getPLID(): Result = " + strReadPLIDRegistryResult);
                    return strReadPLIDRegistryResult;
                }
                LogWrite.addEntry("App().CommonFunctions().getPLID(): ProductLineID key found.");
                LogWrite.addEntry("App().CommonFunctions().getPLID(): strReadPLIDRegistryResult = " + strReadPLIDRegistryResult);
                return strReadPLIDRegistryResult;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().getPLID(): Catch statement = " + e.Message);
                string strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\HPSFupgrade\\PLIDBackup");
                LogWrite.addEntry("App().CommonFunctions().getPLID(): Result = " + strReadPLIDRegistryResult);
                return strReadPLIDRegistryResult;
            }
        }//getPLID Method.

        internal string getPLIDBackup()
        {
            LogWrite.addEntry("App().CommonFunctions().getPLIDBackup():Entering method.");
            try
            {
                // Returns the stored text, or "" when the value is absent or cannot be read.
                string strReadPLIDRegistryResult = RegistryReaderSoftware("MellaDor\\HPActiveSupport\\CPSS\\ServerName");
                if (strReadPLIDRegistryResult == "")
                {
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Registry Key value unreadable.");
                    LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Result = \"\"");
                    return "";
                }
                LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): ProductLineIDBackup key found.");
                LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): strReadPLIDBackupRegistryResult = " + strReadPLIDRegistryResult);
                return strReadPLIDRegistryResult;
            }
            catch (Exception e)
            {
                LogWrite.addEntry("App().CommonFunctions().getPLIDBackup(): Catch statement = " + e.Message);
                return "";
            }
        }//getPLIDBackup Method.

        //This method copys a file from the temp directory to a target directory.
        internal int CopyExe2ToDir(string strFileSourcePath, string strFileTargetPath)
        {
            // Replaces the target with a copy of the source and grants BUILTIN\Users read and
            // execute on it. Success is judged by whether the target exists afterwards, so the
            // result of the permission step does not affect the return. The old target is deleted
            // first because File.Copy without overwrite throws when the target exists; if the copy
            // then fails, the old file is already gone.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): strFileSourcePath = " + strFileSourcePath);
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): strFileTargetPath = " + strFileTargetPath);

                if (File.Exists(strFileTargetPath))
                {
                    LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Target file already detected. Deleting file.");
                    File.Delete(strFileTargetPath);
                }
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Copying file to new location.");
                File.Copy(strFileSourcePath, strFileTargetPath);
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Adding file security.");
                AddReadExecuteFileSecurity(strFileTargetPath);
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): Catch statement = " + ex.Message);
                return 1;
            }
            if (File.Exists(strFileTargetPath))
            {
                LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): File copy to new location SUCCESS! Exiting method.");
                return 0;
            }
            LogWrite.addEntry("App().CommonFunctions().CopyExe2ToDir(): File copy to new location FAIL! Exiting method.");
            return 1;
        }//CopyExe2ToDir method

        internal int AddFileSecurity(string FileName)
        {
            // Adds an allow rule giving BUILTIN\Users full control to the file's existing access
            // list; existing rules stay in place. Returns 1 for a missing file or when reading or
            // writing the access list fails, for example without permission to change it.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): Entering method.");
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FileName = " + FileName);
                System.Security.Principal.SecurityIdentifier usersSid = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, null);

                if (File.Exists(FileName))
                {
                    LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FileName, " + FileName + ", exists.");
                    FileInfo fi = new FileInfo(FileName);
                    System.Security.AccessControl.FileSecurity acl = fi.GetAccessControl();
                    acl.AddAccessRule(new System.Security.AccessControl.FileSystemAccessRule(usersSid, System.Security.AccessControl.FileSystemRights.FullControl, System.Security.AccessControl.AccessControlType.Allow));
                    fi.SetAccessControl(acl);
                    LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): SUCCESS! Exiting method.");
                    return 0;
                }
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): FAIL! Exiting method.");
                return 1;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AddFileSecurity(): Catch statement. e = " + ex.Message);
                return 1;
            }
        } //AddFileSecurity with mod

        //Grants BuiltinUsers read and execute access to a copied executable or package.
        private int AddReadExecuteFileSecurity(string FileName)
        {
            // Same as AddFileSecurity but with ReadAndExecute rights. Adding a rule for a SID that
            // already has an allow rule merges the rights into it.
            try
            {
                LogWrite.addEntry("App().CommonFunctions().AddReadExecuteFileSecurity(): FileName = " + FileName);
                if (!File.Exists(FileName))
                {
                    return 1;
                }
                System.Security.Principal.SecurityIdentifier usersSid = new System.Security.Principal.SecurityIdentifier(System.Security.Principal.WellKnownSidType.BuiltinUsersSid, null);
                FileInfo fi = new FileInfo(FileName);
                System.Security.AccessControl.FileSecurity acl = fi.GetAccessControl();
                acl.AddAccessRule(new System.Security.AccessControl.FileSystemAccessRule(usersSid, System.Security.AccessControl.FileSystemRights.ReadAndExecute, System.Security.AccessControl.AccessControlType.Allow));
                fi.SetAccessControl(acl);
                return 0;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("App().CommonFunctions().AddReadExecuteFileSecurity(): Catch statement. e = " + ex.Message);
                return 1;
            }
        }//AddReadExecuteFileSecurity

        internal List<string> RegistryWriter(string strRegKeyPath, object objRegKeyValue, List<string> DebugLog)
        {
            // Writes one value to HKLM, HKU or HKCR from a full path whose prefix may be short
            // (HKLM\), long (HKEY_LOCAL_MACHINE\) or in the HKEY_LM style. A path matching none of
            // them is ignored. DebugLog is returned as passed in every case. A path shorter than
            // five characters makes the first Substring throw, and the catch returns early.
            try
            {
                if (strRegKeyPath.Substring(0, 5).ToLower().Contains("hklm\\") || strRegKeyPath.ToLower().Contains("hkey_local_machine") || strRegKeyPath.ToLower().Contains("hkey_lm"))
                {
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKLM section");
                    string wow = "";
                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    // Wow6432Node is added only for SOFTWARE paths under HKLM. Other HKLM paths
                    // and the HKU and HKCR branches use the path as given.
                    if (is64BitSystem() == true)
                    {
                        wow = "Wow6432Node\\";
                    }
                    // The offset is the prefix's length: 18 for HKEY_LOCAL_MACHINE, 7 for HKEY_LM
                    // and 4 for HKLM.
                    if (strRegKeyPath.ToLower().Contains("hkey_local_machine")) { intRegPathSpacingOffSet = 18; } else if (strRegKeyPath.ToLower().Contains("hkey_lm")) { intRegPathSpacingOffSet = 7; } else { intRegPathSpacingOffSet = 4; }
                    if (strRegKeyPath.ToLower().Contains("hklm\\software") || strRegKeyPath.ToLower().Contains("hkey_local_machine\\software") || strRegKeyPath.ToLower().Contains("hkey_lm\\software"))
                    {
                        // Takes the text between software\ and the last backslash. Example: in
                        // HKLM\SOFTWARE\Acme\Tool\Name, software starts at index 5 and the last
                        // backslash is at 23, so Substring(14, 23 - 4 - 10) gives Acme\Tool. The
                        // key becomes SOFTWARE\Wow6432Node\Acme\Tool and the value name is Name.
                        strKey = "SOFTWARE\\" + wow + strRegKeyPath.Substring(strRegKeyPath.ToLower().IndexOf("software\\") + 9, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 10);
                    }
                    else
                    {
                        // Takes everything between the first and last backslash:
                        // HKLM\SYSTEM\X\Name gives Substring(5, 13 - 4 - 1), which is SYSTEM\X.
                        strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);
                    }
                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);
                    var key = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet.ToString());
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue.ToString());
                    key.SetValue(strRegKeyValueName, objRegKeyValue);
                    key.Close();
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKLM section");
                }
                else if (strRegKeyPath.Substring(0, 4).ToLower().Contains("hku\\") || strRegKeyPath.ToLower().Contains("hkey_users") || strRegKeyPath.ToLower().Contains("hkey_u"))
                {//For this type HKU\\.DEFAULT is required.
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKU section");
                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    // Offsets 10, 6 and 3 match HKEY_USERS, HKEY_U and HKU. The longer name is
                    // tested first because hkey_u is also contained in hkey_users.
                    if (strRegKeyPath.ToLower().Contains("hkey_users")) { intRegPathSpacingOffSet = 10; } else if (strRegKeyPath.ToLower().Contains("hkey_u")) { intRegPathSpacingOffSet = 6; } else { intRegPathSpacingOffSet = 3; }
                    // Example: HKU\.DEFAULT\Software\X\Name has its last backslash at 23, so
                    // Substring(4, 23 - 3 - 1) gives .DEFAULT\Software\X and the value name is
                    // Name.
                    strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);
                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);
                    var key = Registry.Users.CreateSubKey(strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet.ToString());
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue.ToString());
                    key.SetValue(strRegKeyValueName, objRegKeyValue);
                    key.Close();
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKU section");
                }
                else if (strRegKeyPath.Substring(0, 5).ToLower().Contains("hkcr\\") || strRegKeyPath.ToLower().Contains("hkey_classes_root\\") || strRegKeyPath.ToLower().Contains("hkey_cr"))
                {
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Entering HKCR section");
                    string strRegKeyValueName = "";
                    string strKey = "";
                    int intRegPathSpacingOffSet = 0;

                    // Offsets 17, 7 and 4 match HKEY_CLASSES_ROOT, HKEY_CR and HKCR.
                    if (strRegKeyPath.ToLower().Contains("hkey_classes_root")) { intRegPathSpacingOffSet = 17; } else if (strRegKeyPath.ToLower().Contains("hkey_cr")) { intRegPathSpacingOffSet = 7; } else { intRegPathSpacingOffSet = 4; }
                    strKey = strRegKeyPath.Substring(strRegKeyPath.IndexOf("\\") + 1, strRegKeyPath.LastIndexOf("\\") - intRegPathSpacingOffSet - 1);
                    strRegKeyValueName = strRegKeyPath.Substring(strRegKeyPath.LastIndexOf("\\") + 1);
                    var key = Registry.ClassesRoot.CreateSubKey(strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): intRegPathSpacingOffSet = " + intRegPathSpacingOffSet.ToString());
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strKey = " + strKey);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): strRegKeyValueName = " + strRegKeyValueName);
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): objRegKeyValue = " + objRegKeyValue.ToString());
                    key.SetValue(strRegKeyValueName, objRegKeyValue);
                    key.Close();
                    LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Exiting HKCR section");
                }//if it's HKCR
                return DebugLog;
            }
            catch (Exception ex)
            {
                LogWrite.addEntry("HPThermalAssistant.installControlPanel().RegistryWriter(): Catch statement. Error = " + ex.Message);
                return DebugLog;
            }
        }//RegistryWriter Method.

        //DEBUG DETECT Methods and Functions
        //This function checks for the debug registry key value that is set before diag is launch in debug mode
        internal string DetectDebug()
        {
            try
            {
                // Returns the Debug string under
                // HKLM\Software\[Wow6432Node\]MellaDor\HPActiveSupport\DORDALIOTest, or the text
                // false when the key or the value is missing. A non-string value such as a DWORD
                // fails the string cast and also yields false.
                string strResult = (string)Registry.LocalMachine.OpenSubKey(@"Software\" + set64BitPath() + "MellaDor\\HPActiveSupport\\DORDALIOTest").GetValue("Debug");
                if (strResult == null)
                {
                    return "false";
                }
                else
                {
                    return strResult;
                }
            }
            catch
            {
                return "false";
            }
        } //function: DetectDebug

        /// <summary>
        /// This method copies the file from the resource section to the output directory.
        /// </summary>
        internal void copyFileToResourceDir(string OutputPath, string FileName)
        {
            string strTempPath = Environment.GetEnvironmentVariable("Temp") + "\\";
            // Writes the embedded resource named Resource. followed by FileName to
            // OutputPath\FileName. Manifest resource names are case-sensitive and include that
            // prefix; on a mismatch GetManifestResourceStream returns null, the Length access
            // throws, and the silent catch leaves no file behind.
            string strFilePath = OutputPath + "\\" + FileName;
            try
            {
                Assembly _assembly;
                _assembly = Assembly.GetExecutingAssembly();
                byte[] buffer = new byte[0];
                using (Stream stream = _assembly.GetManifestResourceStream("Resource." + FileName))
                {
                    buffer = new byte[stream.Length];
                    stream.Read(buffer, 0, buffer.Length);
                    stream.Close();
                    stream.Dispose();
                }
                // File.Create truncates an existing file, so the resource always replaces it
                // completely.
                using (Stream writeStream = System.IO.File.Create(strFilePath))
                {
                    writeStream.Write(buffer, 0, buffer.Length);
                    writeStream.Close();
                    writeStream.Dispose();
                }
                // By this point the using block has closed the written file, so the existence test
                // normally passes on the first check.
                do
                {
                    //Wait for the copy to finish
                }
                while (!System.IO.File.Exists(strFilePath));
            }
            catch
            {
            }
        }//copyFileToResourceDir

        //This method checks for what directory the startup folder is under. Varies for different OS.
        internal string getStartUpPath()
        {
            // Returns the Common Programs entry of the machine-wide Shell Folders key. A missing
            // key or a non-string value returns "", while a missing value returns null, because
            // casting null to string succeeds.
            try
            {
                RegistryKey sk1 = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders");
                return (string)sk1.GetValue("Common Programs");
            }
            catch
            {
                return "";
            }
        }//getStartupPath

        internal bool SYSIDCheck(string[] strArraySYSID)
        {
            // Exact, case-sensitive comparison of the board product against each entry; the first
            // match returns true. ReturnWMISYSID gives "" on failure, so an array that contains ""
            // would match a machine whose product cannot be read.
            try
            {
                //Gets the product number from WMI and compares it to our supported list.
                string strCompareSYSID = ReturnWMISYSID();
                for (int x = 0; x < strArraySYSID.Length; x++)
                {
                    if (strArraySYSID[x] == strCompareSYSID)
                    {
                        return true;
                    }
                }
                return false;
            }
            catch
            {
                return false;
            }
        }//end of funtion: SYSIDCheck  

        internal string ReturnWMISYSID()
        {
            // Returns Product from the first Win32_BaseBoard row. A null Product throws on
            // ToString and gives "", as does a query that returns no rows.
            try
            {
                //Gets the baseboard product from WMI.
                string strReturnSYSID;
                System.Management.ObjectQuery query = new System.Management.ObjectQuery("SELECT * FROM Win32_BaseBoard");
                System.Management.ManagementObjectSearcher managementSearch = new System.Management.ManagementObjectSearcher(query);
                System.Management.ManagementObjectCollection objCollection = managementSearch.Get();
                foreach (System.Management.ManagementObject obj in objCollection)
                {
                    strReturnSYSID = obj["Product"].ToString();
                    if (strReturnSYSID != "" || strReturnSYSID != null)
                    {
                        return strReturnSYSID;
                    }
                }
                return "";
            }
            catch
            {
                return "";
            }
        }//end of funtion: ReturnWMISYSID  

        //Check if the machine is 64bit and if it appends the Wow6432Node in the registry
        internal string set64BitPath()
        {
            // The trailing backslash lets callers write "Software\" + set64BitPath() +
            // "MellaDor\..." without an extra separator.
            try
            {
                string wow = "";
                if (is64BitSystem() == true)
                {
                    wow = "Wow6432Node\\";
                }
                return wow;
            }
            catch
            {
                return "";
            }
        }//set64BitPath

        internal bool is64BitSystem()
        {
            // Detects 64-bit Windows by the SysWOW64 copy of notepad.exe at a fixed C: path.
            // Windows installed on another drive or in another folder reads as 32-bit, and every
            // registry helper here then leaves out Wow6432Node.
            if (System.IO.File.Exists(@"c:\windows\syswow64\notepad.exe") == true)
            {
                return true;
            }
            return false;
        }//is64BitSystem

        internal bool CheckSilenceAndOptinForPatchInstall()
        {
            // Always closes WaitWindow.exe first, then returns false only when OptionS is set and
            // InstallOptIn is not; every other combination returns true.
            killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.CommonFunctions().CheckSilenceAndOptinForPatchInstall(): WaitWindow.exe closed.");
            if (GlobalDataClass.OptionS == false || GlobalDataClass.InstallOptIn == true)
            {
                return true;
            }
            else
            {
                return false;
            }
        }//CheckSilenceAndOptinForPatchInstall Method.

        internal string  PostPromptForUpdateActions(string strServerLocation)
        {
            // Returns the name of the next screen. Without GARRIRAFixFlag it hands over to HPSFfix
            // through CreateCallThreadSeperation, which ends the process when its setup succeeds,
            // so GeneralErrorOccurred is returned only when that setup failed. When the opt-in
            // level is too low, ScheduledTaskNoPriorityActions ends the process with exit code 0
            // inside that call.
            bool boolSilenceOptinResult = CheckSilenceAndOptinForPatchInstall();
            if (boolSilenceOptinResult == true)
            {
                if (GlobalDataClass.GARRIRAFixFlag == false)
                {//The HPSFfix has not been launch to allow for thread seperation and custom install logic (scheduled update ignoring patches).
                    CreateCallThreadSeperation(strServerLocation);
                    return "GeneralErrorOccurred";
                }
                else
                {//The thread seperation has been done navigate to the preview screen and continue to install.
                    LogWrite.addEntry("All requirements met.  Proceed to Update/Patch installation");
                    LogWrite.addEntry("App.CommonFunctions().PostPromptForUpdateActions(): Navigating to Install page.");
                    return "InstallPatches";
                }
            }
            else
            {//Not the system is not in an upgrade state and installs are required.  Mark the pending count and exit.
                LogWrite.addEntry("App.CommonFunctions().PostPromptForUpdateActions(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                ScheduledTaskNoPriorityActions();
                return "SystemUpToDate";
            }
        }

        /// <summary>
        /// Fetches HPSFfixEXE.cab into the Updater7 folder, schedules HPSFfix.exe as a task with
        /// arguments that mirror this run's options, starts the task and ends this process with
        /// exit code 1. If the cab step returns a non-zero code, nothing is scheduled and the
        /// method returns normally.
        /// </summary>
        internal void CreateCallThreadSeperation(string strServerLocation)
        {//The HPSFfix has not been launch to allow for thread seperation and custom install logic (scheduled update ignoring patches).
            LogWrite.addEntry("HPSFfix not detected. Scheduling HPSFfix to create thread seperation");
            //Initialize return code.
            int intReturnCode = 0;
            //Download, verify and extract the HPSFfix cab.
            int intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = downloadVerifyExtractCabFile("HPSFfixEXE.cab", strServerLocation);
            LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): intDownloadVerifyExtractHPSFfixEXECabFileReturnCode = " + intDownloadVerifyExtractHPSFfixEXECabFileReturnCode.ToString());
            intReturnCode += intDownloadVerifyExtractHPSFfixEXECabFileReturnCode;
            LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): intReturnCode = " + intReturnCode.ToString());

            if (intReturnCode == 0)
            {
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Creating HPSFfix.exe task to launch.");
                string strHPSFfixEXEPath = strDrariRixPath + "HPSFfix.exe";
                
                // Arguments are built in a fixed order: /hpsffix, optional /s, /a and /m, /p with
                // the launch point, optional /promptaccept, then /NoNewDrariRix. Example: with
                // only OptionS set, launch point X and the prompt not accepted, the result is
                // /hpsffix /s /p X /NoNewDrariRix. The launch point is not quoted, so a value with
                // spaces would split into several arguments.
                string strInstallEXEArgs = "/hpsffix";
                if (GlobalDataClass.OptionS == true)
                    strInstallEXEArgs += " /s";
                if (GlobalDataClass.OptionA == true)
                    strInstallEXEArgs += " /a";
                if (GlobalDataClass.OptionM == true)
                    strInstallEXEArgs += " /m";
                strInstallEXEArgs += " /p " + GlobalDataClass.strLaunchPoint;
                if (GlobalDataClass.UserAlreadyAcceptedUpdatePrompt == true)
                    strInstallEXEArgs += " /promptaccept";
                strInstallEXEArgs += " /NoNewDrariRix";
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): strTaskArgs = " + strInstallEXEArgs);
                // The inverse of Visibility is passed as the silent flag. The task's return code
                // is added to intReturnCode, which does not stop the launch below.
                intReturnCode += CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", strHPSFfixEXEPath, strInstallEXEArgs, (!GlobalDataClass.Visibility));
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Sleeping 3 seconds while task is created.");
                System.Threading.Thread.Sleep(3000);//Sleep 3 seconds then launch HPSFfix (DrariRix self updater) to avoid race condition.
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Launching HPSFfix task.");
                startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");
                LogWrite.addEntry("App.CommonFunctions().CreateCallThreadSeperation(): Sleeping 10 seconds while task is launched.");
                System.Threading.Thread.Sleep(10000);//Sleep 10 seconds to allow the task to complete.

            // Exit runs whatever the task steps returned, so a failed task creation still ends
            // this process.
            System.Environment.Exit(1);//Exit application to allow for SAL to load new DrariRix and do correct update process.
            }
        }

        internal void ScheduledTaskNoPriorityActions()
        {//The optin status is not high enough.  Mark the pending count and exit.
            // Closes WaitWindow.exe, makes sure a status file exists, sets Pending to 1 and ends
            // the process with exit code 0. The exit runs even if the edit fails.
            killProcess("WaitWindow.exe", true);
            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: Closing WaitWindow.exe and DrariRix.exe.");
            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: GlobalDataClass.XMLfilePath = " + GlobalDataClass.XMLfilePath);
            // A missing file is created with Pending 1 at the Updater7 path. An existing file
            // keeps its UPDATE entries and LastCheck, and only Pending changes below.
            if (!File.Exists(GlobalDataClass.XMLfilePath))
            {//No xml file exists. Create one as informing the DrariRix is in the update process.
                LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: No GARRIRAStatus.xml file found: Calling CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate() method.");
                CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
            }

            LogWrite.addEntry("App.CommonFunctions().ScheduledTaskNoPriorityActions(): Updates or patches detected: Scheduled task with not high enough optin status detected: GARRIRAStatus.xml file found: Calling ModifyXMLFileNodeValue() method to change pending to \"1\".");
            ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "1");
            
            System.Environment.Exit(0);
        }

        internal void DeleteUpdater6Directory()
        {
            //Removes the old updater directory.
            string updater6Directory = programdatadir + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater\\";
            // Deletes the Resources\Updater folder and everything in it; the Updater7 folder used
            // elsewhere sits beside it and is not touched. There is no try here, so a locked file
            // or denied access throws to the caller, possibly after part of the tree has already
            // been deleted.
            if (Directory.Exists(updater6Directory))
            {
                Directory.Delete(updater6Directory, true);
            }
        }
    }
}
