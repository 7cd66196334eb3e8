/*
 * Maintains the Windows Help OEM content on the machine. It runs an external help updater, removes
 * OEM help folders and their registry keys, writes the escalation page values and marks the help
 * as customized. Each public static method catches its own failures and records progress and
 * errors in the shared sbInstall buffer instead of throwing, so a caller reads a single log
 * afterwards. OEMKeyPath names the same registry key that CleanupHSC builds as EscKeyPath. When
 * the cleanup deletes that key, SetNewEscPageKeys recreates it and writes fresh values, because no
 * RedirectUrl is left.
 */
using System;
using Microsoft.Win32;
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using System.Text;

internal class HelpAndSupport
{
    private static string OEMKeyPath = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\\mshelp://help/?id=escalation";
    /// <summary>
    /// Collects log lines from every method in this class; nothing here clears it, so it grows
    /// across calls until the caller reads it.
    /// </summary>
    public static StringBuilder sbInstall = new StringBuilder();

    /// <summary>
    /// Starts the updater executable from the given folder with a fixed argument and returns its
    /// exit code. The wait is capped at 15 * 60 * 1000 = 900000 ms (15 minutes). If the process is
    /// still running then, reading ExitCode throws, so a timeout ends in the catch and returns -1,
    /// the same as a failed launch.
    /// </summary>
    public static int RunHelpUpdater(string path)
    {
        try
        {
            Process helpAndSupportInstaller = new Process();
            helpAndSupportInstaller.StartInfo.FileName = path + "\\HPHelpUpdater.exe";
            helpAndSupportInstaller.StartInfo.Arguments = "HPTCE";
            helpAndSupportInstaller.StartInfo.CreateNoWindow = true;
            helpAndSupportInstaller.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;
            sbInstall.AppendLine("Executing: " + helpAndSupportInstaller.StartInfo.FileName);
            helpAndSupportInstaller.Start();
            helpAndSupportInstaller.WaitForExit(15 * 60 * 1000);
            return helpAndSupportInstaller.ExitCode;
        }
        catch (Exception ex)
        {
            sbInstall.AppendLine("Error running HPHelpUpdater : " + ex.Message);
            return -1;
        }
    }

    public static void CleanupHSC()
    {
        //We've been told that we can safely remove entire folders in any OEM folder that doesn't have .h1s files
        //unless the folder contains a non-null HomePage page or a non-null Esc page, in which case we need to preserve
        //the respective page's key.
        //This code removes such folders and their corresponding reg keys
        string baseKeyPath = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM";
        string EscKeyPath = baseKeyPath + @"\TopicProperties\\mshelp://help/?id=escalation";
        string HomePageKeyPath = baseKeyPath + @"\TopicProperties\\mshelp://help/?id=home";
        // When this folder does not exist, the loop below runs zero times, both flags stay false,
        // and both page keys are deleted afterwards.
        string OEMFolder = System.Environment.GetEnvironmentVariable("SystemRoot") + @"\Help\OEM";
        // Opened writable so that the subkeys named after removed folders can be deleted beneath
        // it.
        RegistryKey baseKey = Registry.LocalMachine.OpenSubKey(baseKeyPath, true);
        // These flags build up over all folders: a single kept folder with a matching file is
        // enough to preserve the related key.
        bool keepHomePage = false;
        bool keepEscPage = false;

        //foreach OEM folder in the OEMFolder
        foreach (string child in Directory.Exists(OEMFolder) ? Directory.GetDirectories(OEMFolder) : new string[0])
        {
            string childName = Path.GetFileName(child);
            // The scripts folder is matched case-insensitively and skipped, so it is neither
            // deleted nor counted toward the flags.
            if (childName.ToLower() == "scripts") continue;

            //if this folder has no h1s files, delete it and its reg key. Else, take note if it has a non-null homepage/Esc page
            if (Directory.GetFiles(child, "*.h1s").Length == 0)
            {
                // Folder and key removal sit in separate try blocks, so a failure on one still
                // lets the other be attempted. The registry subkey has the same name as the
                // folder.
                try
                {
                    sbInstall.AppendLine("Removing OEM folder and reg key for " + childName);
                    Directory.Delete(child, true);
                }
                catch (Exception ex)
                {
                    sbInstall.AppendLine("Error removing " + child + ": " + ex.Message);
                }
                try
                {
                    baseKey.DeleteSubKeyTree(childName);
                }
                catch (Exception ex)
                {
                    sbInstall.AppendLine("Error removing key: " + baseKeyPath + "\\" + childName + ": " + ex.Message);
                }
            }
            else
            {
                // The patterns are wildcards, so any .h1s file whose name contains homepage or
                // escalation anywhere counts.
                if (Directory.GetFiles(child, "*homepage*.h1s").Length > 0) keepHomePage = true;
                if (Directory.GetFiles(child, "*escalation*.h1s").Length > 0) keepEscPage = true;
            }
        }

        //if this folder has a homepage, don't delete the homepage page
        if (!keepHomePage)
        {
            sbInstall.AppendLine("Removing home page key");
            try
            {
                // DeleteSubKeyTree throws when the key is absent; that case is logged as an error
                // and the method carries on to the next key.
                Registry.LocalMachine.DeleteSubKeyTree(HomePageKeyPath);
            }
            catch (Exception ex)
            {
                sbInstall.AppendLine("Error removing key: " + HomePageKeyPath + ": " + ex.Message);
            }
        }

        //Similar behavior as homepage page above
        if (!keepEscPage)
        {
            sbInstall.AppendLine("Removing escalation page key");
            try
            {
                Registry.LocalMachine.DeleteSubKeyTree(EscKeyPath);
            }
            catch (Exception ex)
            {
                sbInstall.AppendLine("Error removing key: " + EscKeyPath + ": " + ex.Message);
            }
        }
        if (baseKey != null) baseKey.Close();
    }

    public static void SetNewEscPageKeys()
    {
        try
        {
            // Opened writable, or created when missing, so the values below can be written in
            // either case.
            RegistryKey EscKey = Registry.LocalMachine.OpenSubKey(OEMKeyPath, true);
            if (EscKey == null) EscKey = Registry.LocalMachine.CreateSubKey(OEMKeyPath);

            //only set keys if there is no pre-existing value
            string currEscKey = (string)EscKey.GetValue("RedirectUrl", "");
            // A missing RedirectUrl reads as the empty default, so a freshly created key and an
            // existing key without the value both get the pair. CSS is written only together with
            // RedirectUrl.
            if (currEscKey == "")
            {
                sbInstall.AppendLine("Setting esc page keys");
                EscKey.SetValue("RedirectUrl", @"mshelp://OEM/?id=hp.psg.escalation");
                EscKey.SetValue("CSS", @"mshelp://OEM/?id=hp.psg.csescalation");
            }
            else
            {
                sbInstall.AppendLine("Esc page key is already set to " + currEscKey);
            }
        }
        catch (Exception ex)
        {
            sbInstall.AppendLine("An Error occured setting escalation page reg keys in SetNewEscPageKeys: " + ex.Message);
        }
    }
    public static void SetHelpCustomzedKeyForWin8()
    {
        try
        {
            // GetProcessesByName returns an empty array when no such process runs, so indexing [0]
            // throws and the empty catch treats that as nothing to stop. Only the first matching
            // process is killed.
            Process.GetProcessesByName("HelpPane")[0].Kill();
        }
        catch { }
        try
        {
            // If OEMInformation cannot be opened, OpenSubKey returns null, the SetValue call fails
            // into the catch, and the failure is logged.
            RegistryKey localOEMInfo = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\OEMInformation", true);
            localOEMInfo.SetValue("HelpCustomized", 1, RegistryValueKind.DWord);
        }
        catch (Exception ex)
        {
            sbInstall.AppendLine("An Error occured setting HelpCustomized in SetHelpCustomzedKeyForWin8: " + ex.Message);
        }
    }
}
