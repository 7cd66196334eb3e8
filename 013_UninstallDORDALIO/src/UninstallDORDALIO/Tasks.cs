/*
 * Uninstalls the product and its leftovers by driving Windows tools: msiexec removes installed
 * packages by product code, regsvr32 unregisters COM DLLs, and taskkill stops a running messenger
 * before its hide-taskbar step runs. The product code comes from the registry, with a fixed code
 * as the fallback. Paths come from Program.UninstallSettings and a csSettings instance, and
 * progress is appended to Program.sbInstall. Nearly every method swallows its own exceptions, so a
 * failed step never stops the steps that follow; only remProduct and the pattern overload of
 * deleteFiles report an outcome.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Diagnostics;
using System.Threading;

namespace UninstallDORDALIO
{
    static class Tasks
    {
        #region "Misc Functions"

        /// <summary>
        /// Prefers the code stored in the registry by getProductCode. The constant is used only
        /// when that lookup gives null or "", which includes a missing key or a failed read.
        /// </summary>
        internal static string getProductGuid()
        {
            string GuidProduct = "{21E62565-8639-457C-B64C-A3FF0A8B4D80}";
            string strProductCode = getProductCode();
            if (String.IsNullOrEmpty(strProductCode))
            {
                strProductCode = GuidProduct;
            }
            return strProductCode;
        }

        /// <summary>
        /// Each remProduct call waits for its msiexec to finish, so these removals run one at a
        /// time in the order listed. The exit codes are ignored, so a product that is not installed
        /// simply moves on to the next.
        /// </summary>
        internal static void remOtherMSI()
        {
            // Remove older versions of installed MSI
            // Sample: 07.20.00.07 Active Support Library
            remProduct("{669D4A35-146B-4314-89F1-1AC3D7B88367}");
            // Sample: Active Support Library
            remProduct("{254C37AA-6B72-4300-84F6-98A82419187E}");
            // Sample: 5.0.0.0 (wisp only)
            remProduct("{228C6B46-64E2-404E-898A-EF0830603EF4}");
            // Sample: 5.0.0.0
            remProduct("{FAB0C302-CB18-4A7A-BA03-C3DC23101A68}");
            // Sample: 07.50.00.01 Active Support Library 
            remProduct("{6F340107-F9AA-47C6-B54C-C3A19F11553F}");
        }

        /// <summary>
        /// Empties and removes strPath, recursing depth-first. A subfolder is emptied before its
        /// own Delete is tried, because DirectoryInfo.Delete without recursion fails on a non-empty
        /// folder. Every failure is swallowed, so locked items stay in place and the caller gets no
        /// report.
        /// </summary>
        internal static void deleteFiles(string strPath)
        {
            try
            {
                DirectoryInfo diFolder = new DirectoryInfo(strPath);
                FileSystemInfo[] smFiles = diFolder.GetFileSystemInfos();

                // Remove sub directory and files
                try
                {
                    for (int i = 0; i < smFiles.Length; i++)
                    {
                        if ((smFiles[i].Attributes & FileAttributes.Directory) == FileAttributes.Directory)
                        {
                            deleteFiles(smFiles[i].FullName);
                        }

                        // If the first delete fails, the entry's attributes are reset to Normal
                        // and the delete is retried once. This clears flags such as read-only that
                        // block deletion. A second failure is ignored.
                        try
                        {
                            smFiles[i].Delete();
                        }
                        catch
                        {
                            try
                            {
                                File.SetAttributes(smFiles[i].FullName, System.IO.FileAttributes.Normal);
                                smFiles[i].Delete();
                            }
                            catch { }
                        }
                    }
                }
                catch
                {
                }

                // A final recursive delete removes the folder itself, along with anything the loop
                // could not take away. If this throws, the outer catch ends the method silently.
                diFolder.Delete(true);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Runs regsvr32 with /u to unregister and /s to suppress its dialogs, then blocks until it
        /// exits. The exit code is never read, so a failed unregistration looks the same as a
        /// successful one. Any start failure is swallowed.
        /// </summary>
        internal static void UnRegisterDll(string dllPath)
        {
            Process pRegsvr32 = new Process();
            pRegsvr32.StartInfo.FileName = "regsvr32.exe";
            pRegsvr32.StartInfo.UseShellExecute = false;
            pRegsvr32.StartInfo.CreateNoWindow = true;
            pRegsvr32.StartInfo.WindowStyle = ProcessWindowStyle.Hidden;

            try
            {           
                // The path is wrapped in quotes so that paths containing spaces reach regsvr32 as
                // a single argument.
                pRegsvr32.StartInfo.Arguments = " /u /s \"" + dllPath + "\"";

                pRegsvr32.Start();
                pRegsvr32.WaitForExit();
                pRegsvr32.Close();
            }
            catch (Exception)
            {
            }    
        }

        internal static void UpdateTaskBar(bool RemoveSystemTray)
        {
            try
            {
                if (RemoveSystemTray)
                {
                    csSettings settings = new csSettings();

                    // Get File Version
                    Version appVersion = new Version(settings.getAppVersion());

                    // Only remove taskbar for version greater than 5
                    if (appVersion.Major > 5)
                    {
                        // Check if taskbar was installed
                        if (appVersion.Major == 6)
                        {
                            // Kill it first and wait before calling uninstallation
                            KillProcess("GARRIRAMsgr.exe");
                            // The two-second pause gives the killed messenger time to exit before
                            // a new copy is started with /hidetaskbar.
                            Thread.Sleep(2000);
                        }

                        Process pProgram = new Process();
                        ProcessStartInfo startHideTaskBar = new ProcessStartInfo();

                        if (appVersion.Major == 7)
                        {
                            startHideTaskBar.FileName = Program.UninstallSettings.getMainAppPath() + "GARRIRA.exe";
                        }
                        else if (appVersion.Major == 6)
                        {
                            startHideTaskBar.FileName = settings.getMainAppPath() + @"Resources\GARRIRAMessenger\GARRIRAMsgr.exe";
                        }

                        startHideTaskBar.Arguments = "/hidetaskbar";
                        startHideTaskBar.WindowStyle = ProcessWindowStyle.Hidden;
                        startHideTaskBar.CreateNoWindow = true;
                        pProgram.StartInfo = startHideTaskBar;
                        // The call blocks until the hide-taskbar run exits, so the caller's next
                        // step does not start until the taskbar work is finished.
                        pProgram.Start();
                        pProgram.WaitForExit();
                    }


                }

            }
            catch 
            {
            }

        }

        /// <summary>
        /// Runs taskkill with /IM to match by image name and /F to force termination, so every
        /// process with that exe name is ended without a chance to close cleanly. The method waits
        /// for taskkill to finish and ignores its result.
        /// </summary>
        private static void KillProcess(String ProcessName)
        {
            try
            {
                Process pProgram = new Process();
                ProcessStartInfo start = new ProcessStartInfo();
                start.FileName = "taskkill.exe";
                start.Arguments = "/IM \"" + ProcessName + "\" /F";
                start.WindowStyle = ProcessWindowStyle.Hidden;
                start.CreateNoWindow = true;
                pProgram.StartInfo = start;
                pProgram.Start();
                pProgram.WaitForExit();
            }
            catch
            {
            }
        }

        /// <summary>
        /// Unregisters the taskbar DLL when RemoveSystemTray is set. The path is built from the
        /// main app path, so that path must end with a backslash for the concatenation to yield a
        /// valid file path.
        /// </summary>
        internal static void UnregisterTaskbar(bool RemoveSystemTray)
        {
            if (RemoveSystemTray)
            {
                UnRegisterDll(Program.UninstallSettings.getMainAppPath() + @"Resources\GARRIRAMessenger\GARRIRATaskbar.dll");
            }
        }

        /// <summary>
        /// Does two independent jobs, each in its own try block, so that a failure in the first
        /// never skips the second. The first runs Resource.exe from the %temp% folder with
        /// /uninstall, but only if that file exists. The second unregisters the network-check
        /// plugin DLL.
        /// </summary>
        internal static void uninstallResources()
        {
            try
            {
                string ResUnInstall = Environment.GetEnvironmentVariable("temp") + "\\Resource.exe";

                if (File.Exists(ResUnInstall))
                {
                    Process pResource = new Process();
                    ProcessStartInfo startResource = new ProcessStartInfo();
                    startResource.FileName = ResUnInstall;
                    startResource.Arguments = @"/uninstall";
                    startResource.WindowStyle = ProcessWindowStyle.Hidden;
                    startResource.CreateNoWindow = true;
                    pResource.StartInfo = startResource;
                    pResource.Start();
                    pResource.WaitForExit();
                }
            }
            catch
            {
            }

            try
            {
                // unregister network check - this has to be done by the uninstallation tool because
                // after uninstalling it we cannot access the files and the files do not get unregistered
                // when the product is deleted
                string strPath = Program.UninstallSettings.getMainAppPath() + @"Resources\NorlaFen\NorlaFenPlugin.dll";
                if (File.Exists(strPath))
                {
                    Program.sbInstall.AppendLine("Unregistering " + strPath);
                    UnRegisterDll(strPath);
                }
            }
            catch
            {
            }

        }

        /// <summary>
        /// Runs msiexec with /x to uninstall and /qn for no user interface, waits for it to finish,
        /// logs the code before and after, and returns msiexec's exit code. If msiexec cannot be
        /// started or waited on, the method writes the message to the console and returns 1.
        /// </summary>
        internal static int remProduct(string strProductCode)
        {
            try
            {
                Program.sbInstall.AppendLine("remProduct called:" + strProductCode);
                Process pProgram = new Process();
                ProcessStartInfo startInstaller = new ProcessStartInfo();
                String windir = Environment.GetEnvironmentVariable("windir");
                startInstaller.FileName = windir + "\\system32\\msiexec.exe";
                // A null code becomes "", and any double quotes are stripped so the value cannot
                // end the quoted argument early. For example, {ABC} becomes /x "{ABC}" /qn.
                startInstaller.Arguments = "/x \"" + (strProductCode ?? "").Replace("\"", "") + "\" /qn";
                startInstaller.WindowStyle = ProcessWindowStyle.Hidden;
                startInstaller.CreateNoWindow = true;
                pProgram.StartInfo = startInstaller;
                pProgram.Start();
                pProgram.WaitForExit();
                int ExitCode = pProgram.ExitCode;
                Program.sbInstall.AppendLine("Exit Code:" + strProductCode + "=" + ExitCode.ToString());
                return ExitCode; // 1605 Not Installed
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);

                return 1;
            }
        }

        /// <summary>
        /// Deletes the top-level files in strPath that match strPattern. It does not recurse, and
        /// entries that match but are folders are skipped. It returns true only if every delete
        /// succeeds. The first failure stops the loop and returns false, so later matches stay on
        /// disk.
        /// </summary>
        internal static bool deleteFiles(string strPath, string strPattern)
        {
            try
            {
                DirectoryInfo diFolder = new DirectoryInfo(strPath);
                FileSystemInfo[] smFiles = diFolder.GetFileSystemInfos(strPattern);

                // Remove files only
                for (int i = 0; i < smFiles.Length; i++)
                {
                    if ((smFiles[i].Attributes & FileAttributes.Directory) != FileAttributes.Directory)
                    {
                        smFiles[i].Delete();
                    }
                }
                return true;
            }
            catch
            {
                return false;
            }
        }


        /// <summary>
        /// Reads the Product value from HKLM under Software, with the str64RegPath prefix placed
        /// before the vendor subkey. Any failure returns "", so the caller cannot tell a missing
        /// key from a missing value.
        /// </summary>
        internal static string getProductCode()
        {
            try
            {
                using (RegistryKey regDORDALIO = Registry.LocalMachine.OpenSubKey(@"Software\" + Program.UninstallSettings.str64RegPath + "MellaDor\\HPActiveSupport"))
                {
                    // When the key is missing, regDORDALIO is null and this line throws; the catch
                    // turns that into "".
                    object objValue = regDORDALIO.GetValue("Product", null);
                    if (objValue != null)
                    {
                        // The cast throws if Product is stored as a non-string type such as DWORD,
                        // and the catch then returns "".
                        return (string)objValue;
                    }
                    else
                    {
                        return "";
                    }
                }
            }
            catch
            {
                return "";
            }
        }

        #endregion
        #region "Global Variables"
        /// <summary>
        /// Builds a new array of 26 culture names on every call, so a caller can change the array
        /// it gets back without affecting any other caller. The casing is not consistent: "pt-br",
        /// "zh-cn" and "zh-hk" are lower case, while the rest use the mixed-case form.
        /// </summary>
        internal static string[] getLanguageArray()
        {
            string[] langArray;

            langArray = new string[] {"ar-SA",
            "pt-br",
            "pt-PT",
            "cs-CZ",
            "da-DK",
            "nl-NL",
            "en-US",
            "fi-FI",
            "fr-FR",
            "de-DE",
            "el-GR",
            "he-IL",
            "hr-HR",
            "hu-HU",
            "it-IT",
            "ja-JP",
            "ko-KR",
            "nb-NO",
            "pl-PL",
            "ru-RU",
            "zh-cn",
            "zh-hk",
            "zh-TW",
            "es-ES",
            "sv-SE",
            "tr-TR"};
            return langArray;
        }

        // Used to convert asl art language to compatible msi
        internal static string getAslLanguage()
        {
            //Get Current Culture
            try
            {
                // The UI culture decides the result, not the formatting culture. The culture name
                // is lower-cased so that the two-letter prefix and the full-name checks below
                // ignore case.
                System.Globalization.CultureInfo objCulture = System.Globalization.CultureInfo.CurrentUICulture;
                String lang_id = objCulture.Name.ToLower();

                // The invariant culture has an empty name, which takes the else branch and gives
                // "en-US".
                if (lang_id != "")
                {
                    // The match uses only the first two letters, so every regional variant maps to
                    // one chosen code. For example, "fr-CA" gives "fr-FR". If the name is shorter
                    // than two characters, Substring throws and the catch returns "en-US".
                    switch (lang_id.Substring(0, 2))
                    {
                        case "ar":
                            return "ar-SA";
                        case "bg":
                            return "bg-BG";
                        // Catalan, Galician and Basque all map to Spanish, as do "es" names below.
                        case "ca":
                            return "es-ES";
                        case "gl":
                            return "es-ES";
                        case "eu":
                            return "es-ES";
                        // Only "pt-br" maps to Brazilian Portuguese. Every other "pt" name,
                        // including plain "pt", gives "pt-PT".
                        case "pt":
                            if (lang_id == "pt-br")
                                return "pt-BR";
                            else
                                return "pt-PT";
                        case "cs":
                            return "cs-CZ";
                        case "da":
                            return "da-DK";
                        case "et":
                            return "et-EE";
                        case "nl":
                            return "nl-NL";
                        case "en":
                            return "en-US";
                        case "fi":
                            return "fi-FI";
                        case "fr":
                            return "fr-FR";
                        case "de":
                            return "de-DE";
                        case "el":
                            return "el-GR";
                        case "he":
                            return "he-IL";
                        case "hu":
                            return "hu-HU";
                        case "it":
                            return "it-IT";
                        case "ja":
                            return "ja-JP";
                        case "ko":
                            return "ko-KR";
                        case "lt":
                            return "lt-LT";
                        case "lv":
                            return "lv-LV";
                        case "nb":
                            return "nb-NO";
                        // Norwegian in all its forms ("nb", "no" and "nn") maps to "nb-NO".
                        case "no":
                            return "nb-NO";
                        case "nn":
                            return "nb-NO";
                        case "pl":
                            return "pl-PL";
                        case "ro":
                            return "ro-RO";
                        case "ru":
                            return "ru-RU";
                        case "sk":
                            return "sk-SK";
                        case "sl":
                            return "sl-SI";
                        case "sr":
                            return "sr-BA";
                        // Only the exact names "zh-cn", "zh-hk" and "zh-tw" keep their region.
                        // Others such as "zh-sg" or "zh-hans" fall back to "zh-CN".
                        case "zh":
                            if (lang_id == "zh-cn")
                                return "zh-CN";
                            else if (lang_id == "zh-hk")
                                return "zh-HK";
                            else if (lang_id == "zh-tw")
                                return "zh-TW";
                            else
                                return "zh-CN";
                        case "es":
                            return "es-ES";
                        case "sv":
                            return "sv-SE";
                        case "th":
                            return "th-TH";
                        case "tr":
                            return "tr-TR";
                        case "uk":
                            return "uk-UA";
                        // Any language not listed falls back to "en-US", the same result as an
                        // empty name or an exception.
                        default:
                            return "en-US";
                    }
                }
                else
                {
                    return "en-US";
                }

            }
            catch
            {
                return "en-US";
            }
        }
    }
    #endregion
}
