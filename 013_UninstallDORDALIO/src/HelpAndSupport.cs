/*
 * Removes and sets up Windows Help and Support customization data in the registry and under
 * %SystemRoot%\Help\OEM, and runs an external help updater. Each method writes its progress and
 * errors into the shared sbInstall log and catches most failures itself. CleanupHSC deletes OEM
 * content folders that hold no .h1s topic files, together with the registry subkeys of the same
 * names. It then drops the home and escalation topic keys when no kept folder supplies those
 * pages. SetNewEscPageKeys writes the escalation redirect under the same key that CleanupHSC can
 * remove, and SetHelpCustomzedKeyForWin8 stops a running HelpPane and marks help as customized.
 */
using System;
using System.Linq;
using System.Text;
using System.IO;
using Microsoft.Win32;

internal class HelpAndSupport
{
    /// <summary>
    /// Log shared by all four methods; each appends progress or error lines and nothing here clears
    /// it, so output accumulates across calls.
    /// </summary>
    public static StringBuilder sbInstall = new StringBuilder();
    /// <summary>
    /// This is the same escalation topic key that CleanupHSC builds as EscKeyPath, so cleanup can
    /// delete the values that SetNewEscPageKeys writes here.
    /// </summary>
    private const string OEMKeyPath = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\\mshelp://help/?id=escalation";

    /// <summary>
    /// Runs the updater executable found directly inside path, hidden and with a fixed argument,
    /// and returns its exit code, or -1 when starting it or reading the code fails.
    /// </summary>
    public static int RunHelpUpdater(string path)
    {
        try
        {
            System.Diagnostics.Process proc = new System.Diagnostics.Process();
            proc.StartInfo.FileName = path + @"\HPHelpUpdater.exe";
            proc.StartInfo.Arguments = "HPTCE";
            proc.StartInfo.CreateNoWindow = true;
            proc.StartInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;

            sbInstall.AppendLine("Executing: " + proc.StartInfo.FileName);

            proc.Start();
            // Waits at most 900000 ms (15 minutes); if the process is still running then, reading
            // ExitCode throws InvalidOperationException, which the catch turns into -1.
            proc.WaitForExit(900000);
            return proc.ExitCode;
        }
        catch (Exception e)
        {
            sbInstall.AppendLine("Error running HPHelpUpdater : " + e.Message);
            return -1;
        }
    }

    public static void CleanupHSC()
    {
        string baseKeyPath = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM";
        string EscKeyPath = baseKeyPath + @"\TopicProperties\\mshelp://help/?id=escalation";
        string HomePageKeyPath = baseKeyPath + @"\TopicProperties\\mshelp://help/?id=home";
        string OEMFolder = Environment.GetEnvironmentVariable("SystemRoot") + @"\Help\OEM";
        // Opened writable for deleting per-folder subkeys; if the OEM key is absent this is null,
        // and each DeleteSubKeyTree call on it below throws, which is caught and logged.
        RegistryKey baseKey = Registry.LocalMachine.OpenSubKey(baseKeyPath, true);
        // Set only by folders that are kept, so the topic-key deletions after the loop must wait
        // until every folder has been checked.
        bool bHasHomePage = false, bHasEscPage = false;
        // A missing Help\OEM folder has no folders to remove.
        foreach (string dir in Directory.Exists(OEMFolder) ? Directory.GetDirectories(OEMFolder) : new string[0])
        {
            string childName = Path.GetFileName(dir);
            // A folder named scripts, in any letter case, is never deleted and never counts as
            // supplying a page.
            if(childName.ToLower() == "scripts") continue;
            // A folder with no .h1s file is removed along with the registry subkey of the same
            // name, each in its own try so that one failure does not skip the other.
            if (Directory.GetFiles(dir, "*.h1s").Length == 0)
            {
                try
                {
                    sbInstall.AppendLine("Removing OEM folder and reg key for " + childName);
                    Directory.Delete(dir, true);
                }
                catch (Exception e)
                {
                    sbInstall.AppendLine("Error removing " + dir + ": " + e.Message);
                }
                try
                {
                    baseKey.DeleteSubKeyTree(childName);
                }
                catch (Exception e)
                {
                    sbInstall.AppendLine("Error removing key: " + baseKeyPath + @"\" + childName + ": " + e.Message);
                }
            }
            else
            {
                // Example: a kept folder containing oem_homepage.h1s matches *homepage*.h1s and
                // sets bHasHomePage, so the home topic key survives.
                if (Directory.GetFiles(dir, "*homepage*.h1s").Length != 0) bHasHomePage = true;
                if (Directory.GetFiles(dir, "*escalation*.h1s").Length != 0) bHasEscPage = true;
            }
        }

        if (!bHasHomePage)
        {
            sbInstall.AppendLine("Removing home page key");
            try
            {
                // DeleteSubKeyTree throws when the key does not exist, so an already missing key
                // only adds an error line.
                Registry.LocalMachine.DeleteSubKeyTree(HomePageKeyPath);
            }
            catch (Exception e)
            {
                sbInstall.AppendLine("Error removing key: " + HomePageKeyPath + ": " + e.Message);
            }
        }

        if (!bHasEscPage)
        {
            sbInstall.AppendLine("Removing escalation page key");
            try
            {
                Registry.LocalMachine.DeleteSubKeyTree(EscKeyPath);
            }
            catch (Exception e)
            {
                sbInstall.AppendLine("Error removing key: " + EscKeyPath + ": " + e.Message);
            }
        }
        if (baseKey != null) baseKey.Close();
    }

    public static void SetNewEscPageKeys()
    {
        try
        {
            //For Win7/8, we are registering a new location for the custom escalation page,
            //to get around the 'loading' page issue that Help and Support Uses for
            //all escalation pages.
            RegistryKey escKey = Registry.LocalMachine.OpenSubKey(OEMKeyPath, true);
            // Creating the key when it is missing gives the later GetValue and SetValue calls a
            // target.
            if (escKey == null) escKey = Registry.LocalMachine.CreateSubKey(OEMKeyPath);

            //Don't re-write this value if it's already there.
            string inValue = (string)escKey.GetValue(@"RedirectUrl", "");
            // Both values are written only when RedirectUrl is missing or empty; CSS is not
            // checked on its own, so an existing RedirectUrl leaves CSS as it is.
            if (inValue == "")
            {
                sbInstall.AppendLine("Setting esc page keys");
                escKey.SetValue(@"RedirectUrl", @"mshelp://OEM/?id=hp.psg.escalation");
                escKey.SetValue(@"CSS", @"mshelp://OEM/?id=hp.psg.csescalation");
            }
            else
            {
                sbInstall.AppendLine("Esc page key is already set to " + inValue);
            }
            escKey.Close();
        }
        catch (Exception ex)
        {
            sbInstall.AppendLine("An Error occured setting escalation page reg keys in SetNewEscPageKeys: " + ex.Message);
        }
    }

    public static void SetHelpCustomzedKeyForWin8()
    {
        //kill HelpPane, so that it has to restart. A reboot is required from our app for the Esc pane's CSS to apply.
        //Restarting HelpPane helps avoid a reboot if he user installed Win8 and launches our app right away.
        try
        {
            // GetProcessesByName returns an empty array when HelpPane is not running, which makes
            // [0] throw and the empty catch ignore it; only the first instance found is killed.
            System.Diagnostics.Process.GetProcessesByName("HelpPane")[0].Kill();
        }
        catch
        {
        }

        //This key is generally used to indicate that there is custom info displayed in Help and support.
        try
        {
            // If OEMInformation is missing, key is null and SetValue throws, which the catch logs;
            // otherwise HelpCustomized is stored as DWORD 1.
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\OEMInformation", true);
            key.SetValue("HelpCustomized", 1, RegistryValueKind.DWord);
        }
        catch (Exception ex)
        {            
            sbInstall.AppendLine("An Error occured setting HelpCustomized in SetHelpCustomzedKeyForWin8: " + ex.Message);
        }
    }
}
