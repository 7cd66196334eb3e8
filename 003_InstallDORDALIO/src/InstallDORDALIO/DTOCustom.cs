/*
 * Applies model-specific customizations during installation. It derives a product-line code from a
 * family string, writes the ProductLine registry value, installs update shortcuts and a carousel
 * tile matching the version GetSmartCenterMajorVersion reports, and removes legacy components. The
 * constructor has to run first, since ApplyProductLineOverrideForTouchSmart writes the string it
 * stores. Platform checks read environment variables and an ini file whose path is kept in the
 * registry. Every public method catches its own exceptions and reports through Program.sbInstall,
 * and the bool methods return false on failure. The private helpers for launching processes and
 * copying files log their errors and swallow them.
 */
using System;
using System.IO;
using Microsoft.Win32;

namespace InstallDORDALIO
{
    class DTOCustom
    {
        //setting default of first passed in item in MU list file to begin with
        public string ProductLine = "6J";
        /// <summary>
        /// Holds the constructor argument exactly as given, whatever its length; this is the value
        /// written when the platform check fails.
        /// </summary>
        private string ProductLineFirst11FromWMI = "";

        /// <summary>
        /// The product-line code is the two characters at indexes 9 and 10, which needs a string of
        /// at least 11 characters; for the 11-character "ABCDEFGHIJK" it becomes "JK". Shorter
        /// strings keep the "6J" default.
        /// </summary>
        public DTOCustom(string psgProductFamily)
        {
            ProductLineFirst11FromWMI = psgProductFamily;
            if (psgProductFamily.Length >= 11)
            {
                ProductLine = psgProductFamily.Substring(9, 2);
            }
        }

        /// <summary>
        /// Need to override product line for ProductLine value similar to other applaucnes
        /// was performed in DORDALIO 1.5.x
        /// </summary>
        /// <returns></returns>
        public bool ApplyProductLineOverrideForTouchSmart()
        {
            try
            {
                // The path is "Software\" plus the str64RegPath prefix from the install settings.
                // When this key does not exist, nothing is written and the method still returns
                // true.
                RegistryKey keyProductLine = Registry.LocalMachine.OpenSubKey("Software\\" + Program.InstallSettings.str64RegPath + @"MellaDor\HPActiveSupport", true);
                if (null != keyProductLine)
                {
                    Program.sbInstall.AppendLine("DTOCustom.ApplyProductLineOverrideForTouchSmart: productLine=" + ProductLine + ". Checking if TouchSmart");
                    // The derived ProductLine field is only logged here. What gets written is
                    // either a fixed string or the unmodified constructor argument.
                    if (IsTouchSmart())
                    {
                        Program.sbInstall.AppendLine("DTOCustom.ApplyProductLineOverrideForTouchSmart: TouchSmart detected");
                        keyProductLine.SetValue("ProductLine", "TouchSmart", RegistryValueKind.String);
                    }
                    else
                    {
                        Program.sbInstall.AppendLine("DTOCustom.ApplyProductLineOverrideForTouchSmart: Not a TouchSmart, setting value to "+ProductLineFirst11FromWMI);
                        keyProductLine.SetValue("ProductLine", ProductLineFirst11FromWMI, RegistryValueKind.String);
                    }
                    keyProductLine.Close();
                }
            }
            catch (System.Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in DTOCustom.ApplyProductLineOverrideForTouchSmart: " + ex.Message);
                return false;
            }
            return true;
        }

        private bool IsTouchSmart()
        {
            //add support for Hollywood TouchSmart, which doesn't have PCSUBBRAND
            String touchPlatform = Environment.ExpandEnvironmentVariables("%PLT.TOU%");
            // ExpandEnvironmentVariables leaves an undefined variable as its literal %...% text,
            // so only a variable actually set to "1" passes this check.
            if (touchPlatform == "1") return true;

            string subBrand = getPCSUBBRANDForCPC();
            // Otherwise the sub-brand read from the ini file decides, compared case-insensitively;
            // the empty result from any lookup failure yields false.
            return (subBrand.ToLower() == "crossfire");
        }

        private string getPCSUBBRANDForCPC()
        {
            string subBrand = "";
            try
            {
                //need to get the PCSUBBRAND from the CPC RStonePost ini file
                RegistryKey keyHPQCommon = Registry.Users.OpenSubKey(@".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\IXVEVO\HPQware", false);
                if (null == keyHPQCommon)
                {
                    Program.sbInstall.AppendLine("HPQware is not present");
                }
                else
                {
                    // Convert.ToString turns a missing value into the empty default, which
                    // getINIValue then logs as a file that does not exist.
                    string RSFile = Convert.ToString(keyHPQCommon.GetValue("RStonePost", ""));
                    subBrand = getINIValue(RSFile, "PCSUBBRAND=");
                }
            }
            catch (Exception exc)
            {
                Program.sbInstall.AppendLine("Error getting CPC PCSUBBRAND: " + exc.Message);
            }
            return subBrand;
        }
        private string getINIValue(string RSFile, string searchStr)
        {
            //################################################################
            //:PARAM RSFile    : the path to the ini file in which to look for searchStr
            //:PARAM searchStr : the strinig to search for in the file
            //:RETURN          : the data after the string
            //################################################################
            string value = "";
            try
            {
                if (File.Exists(RSFile))
                {
                    StreamReader sr = new StreamReader(RSFile);
                    string rstoneTxt = sr.ReadToEnd();
                    sr.Close();
                    string rstoneTxtLower = rstoneTxt.ToLower();

                    // The search runs on a lowercased copy so the key matches in any case. The
                    // index is then applied to the original text, so the value keeps its own
                    // casing. Only the first occurrence is used.
                    int idx = rstoneTxtLower.IndexOf(searchStr.ToLower());
                    if (idx >= 0)
                    {
                        // The value ends at the line break ("\r\n" or "\n") or at the end of the file.
                        int endIdx = rstoneTxt.IndexOf("\n", idx);
                        if (endIdx < 0) endIdx = rstoneTxt.Length;
                        if (endIdx > 0)
                        {
                            // With "PCSUBBRAND=" (11 characters) found at 40 and the line break at
                            // 60, the value is the 9 characters from 51 to 59.
                            value = rstoneTxt.Substring(idx + searchStr.Length, endIdx - idx - searchStr.Length).TrimEnd('\r');
                        }
                    }
                }
                else
                {
                    Program.sbInstall.AppendLine(RSFile + ": does not exist");
                }
            }
            catch (Exception ex)
            {
              Program.sbInstall.AppendLine("Error getting INI Value for " + searchStr + " in " + RSFile + " : " + ex.Message);
            }
            return value;
        }

        /// <summary>
        /// Installs update integration for the version that GetSmartCenterMajorVersion reports,
        /// using the resources under the TSUpdates subfolder, and then deletes those resources.
        /// Versions 4 and 5 register XML app files, version 5 also adds Start menu shortcuts, and
        /// version 6 adds a shortcut to the main app plus a carousel tile. Any other version,
        /// including 0, goes straight to cleanup. Returns false only when an exception reaches the
        /// outer catch.
        /// </summary>
        public bool ApplyTSMCUpdates(string DORDALIOResourcesPath)
        {
            try
            {
                Program.sbInstall.AppendLine("ApplyTSMCUpdates");
                //NOTE: always non-64 since TouchSmart is 32-bit only
                string tsProgFilesPath = Program.InstallSettings.progFilesPath + @"\Hewlett-Calmelix\TouchSmart\SmartCenter";
                // The all-users Start menu Programs folder, used as the base for the shortcuts
                // created below.
                string commonStartMenuPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms);

                //files to delete once done
                //TSResMon_2DA0D7B6-497E-4e79-BBF8-E814908E1FCD.xml
                //Updates_EEE1C64A-AA3E-4172-8DA0-E767566886CD.xml
                //BackProc_3D6C1744-513B-4dc1-8CE6-C65F002045FC.xml
                string dtoPath = DORDALIOResourcesPath + @"\TSUpdates\";
                string tsResMonRegFile = "TSResMon_2DA0D7B6-497E-4e79-BBF8-E814908E1FCD.xml";
                string tsUpdatesRegFile = "Updates_EEE1C64A-AA3E-4172-8DA0-E767566886CD.xml";
                string tsBackProcFile = "BackProc_3D6C1744-513B-4dc1-8CE6-C65F002045FC.xml";
                // These three names are the files that are registered or copied below, and also
                // the ones removed from the root of dtoPath afterwards.
                string[] filesTobeDeleted = { tsBackProcFile, tsResMonRegFile, tsUpdatesRegFile };

                string updatesLnkName = "Updates";
                string updatesLnk = updatesLnkName + ".lnk";
                string resmonLnkName = "ResMon";
                string resmonLnk = resmonLnkName + ".lnk";
                string updatesIcon = "DORDALIOUpdater.ico";
                // Helper run to apply MUI titles to a created shortcut; each call passes it an XML
                // file, a resource DLL and the .lnk path.
                string shortCutMUIApplyProgram = dtoPath + @"ShortcutStuff\shortcutCreator.exe";

                if (Directory.Exists(dtoPath))
                {
                    CShellLink shortSC = new CShellLink();
                    // Returns 0 when the version can't be read, which matches no case below.
                    int smartCenterMajorVer = GetSmartCenterMajorVersion();
                    switch (smartCenterMajorVer)
                    {
                        case 4:
                        case 5:
                            Program.sbInstall.AppendLine("Copying TouchSmart/Magic Canvas integration stuff");
                            // This folder is used only if it already exists. Otherwise no XML file
                            // is copied or registered, though version 5 still creates its
                            // shortcuts.
                            string tsDefaultAppSettings = @"C:\ProgramData\Velvito-Calmelix\TouchSmart\SmartCenter\DefaultAppSettings\\";
                            if (Directory.Exists(tsDefaultAppSettings))
                            {
                                string smartCenterExe = tsProgFilesPath + @"\RegisterSmartCenterApp.exe";
                                foreach (string regFile in filesTobeDeleted)
                                {
                                    string regFileTobeCopied = regFile;
                                    //copy 4/5 or 6 specific reg file to DefaultAppSettings folder
                                    if (regFileTobeCopied.StartsWith("Updates"))
                                    {
                                        regFileTobeCopied = "TS" + smartCenterMajorVer.ToString() + "\\" + regFile;
                                    }
                                    Program.sbInstall.AppendLine("Copying Updates reg file to defaultAppSettingsPath");
                                    CopyFile(dtoPath + regFileTobeCopied, tsDefaultAppSettings);
                                    Program.sbInstall.AppendLine("Running TouchSmart registration for: " + regFile);
                                    // Each registration is given 5000 ms, and its output is
                                    // discarded.
                                    RunProgramHidden(smartCenterExe, "updateconfig " + tsDefaultAppSettings + @"\" + regFile, 5000);
                                }
                            }

                            if (smartCenterMajorVer == 5)
                            {
                                //create start menu entries for TSUpdates and ResMon
                                string tsCommon = commonStartMenuPath + @"\IXVEVO TouchSmart\More IXVEVO TouchSmart Apps\";

                                Program.sbInstall.AppendLine("Creating shortcuts for Updates and Resmon");
                                shortSC.CreateLink(updatesLnkName, tsCommon + updatesLnk, dtoPath + @"\TSUpdatesLauncher.exe", dtoPath, "",
                                                     "", 0, 0, CShellLink.SHOW.Normal);
                                shortSC.CreateLink(resmonLnkName, tsCommon + resmonLnk, tsProgFilesPath + @"\TSHostedAppLauncher.exe", dtoPath, "ResMonReq.xml",
                                                     dtoPath + @"\TSResMon.exe", 0, 0, CShellLink.SHOW.Normal);
                                Program.sbInstall.AppendLine("Applying MUI titles for the shortcut: Updates");
                                // The helper's standard output is appended to the install log, and
                                // the 30000 ms cap bounds each call.
                                Program.sbInstall.AppendLine(RunProgramHidden(shortCutMUIApplyProgram, tsDefaultAppSettings + @"\" +
                                                        tsUpdatesRegFile + " \"" + dtoPath + "\\UpdatesRes.dll\" \"" +
                                                        tsCommon + updatesLnk + "\"", 30000));

                                Program.sbInstall.AppendLine("Applying MUI titles for the shortcut: Resmon");
                                Program.sbInstall.AppendLine(RunProgramHidden(shortCutMUIApplyProgram, tsDefaultAppSettings + @"\" +
                                                        tsResMonRegFile + " \"" + dtoPath + "\\ResMonRes.dll\" \"" +
                                                        tsCommon + resmonLnk + "\"", 30000));
                            }
                            break;
                        case 6:
                            //things we need for this to work: update registry keys, 
                            // create shortcut with MUI strings in the documentation tags
                            // run exe as current user to create a user carousel instance

                            string tsDefaultCarouselPath = @"C:\Users\Default\AppData\Local\IXVEVO Magic Canvas\TouchSmart\SmartCenter\Carousel";
                            // Resolved from this process's LocalApplicationData, so the user copy
                            // goes to the profile of the account running the installer.
                            string tsUserCarouselPath = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData) + @"\IXVEVO Magic Canvas\TouchSmart\SmartCenter\Carousel";
                            string smartCenterExe_v6 = tsProgFilesPath + @"\SmartCenter.exe";

                            string magicCanvasProgFilesPath = commonStartMenuPath + @"\IXVEVO Magic Canvas\";
                            //create the shortcut only
                            Program.sbInstall.AppendLine("Creating shortcuts for Updates");
                            shortSC.CreateLink(updatesLnkName, magicCanvasProgFilesPath + updatesLnk, Program.InstallSettings.getMainAppPath() + "GARRIRA.exe", dtoPath, "/L Updates",
                                                dtoPath + "\\" + updatesIcon, 0, 0, CShellLink.SHOW.Normal);

                            Program.sbInstall.AppendLine("Applying MUI titles for the shortcut: Updates");
                            // The version 6 shortcut takes its MUI titles from the TS5 copy of the
                            // Updates XML, while the TS6 copy is the one sent to the carousel
                            // folders.
                            Program.sbInstall.AppendLine(RunProgramHidden(shortCutMUIApplyProgram, "\"" + dtoPath + "\\TS5\\" + tsUpdatesRegFile + "\" \"" +
                                                            dtoPath + "\\UpdatesRes.dll\" \"" +
                                                            magicCanvasProgFilesPath + updatesLnk + "\"", 30000));
                            
                            Program.sbInstall.AppendLine("Copying Updates reg file to both carousel folders");
                            CopyFile(dtoPath + @"\TS6\" + tsUpdatesRegFile, tsDefaultCarouselPath);
                            CopyFile(dtoPath + @"\TS6\" + tsUpdatesRegFile, tsUserCarouselPath);

                            //now create the carousel icon by running this exe in current user context
                            Program.sbInstall.AppendLine("Running smartcenter.exe tocarousel to create Updates tile");
                            // Runs under the installer's own account, matching the user carousel
                            // folder filled just above.
                            RunProgramHidden(smartCenterExe_v6, "tocarousel", 5000);

                            break;
                    }
                    //clean up all files that aren't helpful to product
                    foreach (string file in filesTobeDeleted)
                    {
                        // Cleanup runs after the switch because the cases read from these XML
                        // files, the TS subfolders and the ShortcutStuff helper. File.Delete does
                        // not throw for a file that is already gone.
                        File.Delete(dtoPath + file);
                    }
                    Program.sbInstall.AppendLine("Removing irrelevant files and folders from TSUpdates");
                    // For version 6 and later, only root files whose names start with "Updates" or
                    // the icon name survive; the created shortcut uses that icon inside dtoPath.
                    if (smartCenterMajorVer >= 6)
                    {
                        foreach (string file in Directory.GetFiles(dtoPath))
                        {
                            string fileName = file.Substring(file.LastIndexOf("\\") + 1);
                            if (!(fileName.StartsWith(updatesLnkName) || fileName.StartsWith(updatesIcon)))
                                File.Delete(file);
                        }
                    }
                    // Directory.Delete throws for a missing folder, so an absent folder here ends
                    // the method through the outer catch with false, and the later folders stay in
                    // place.
                    Directory.Delete(dtoPath + "TS4", true);
                    Directory.Delete(dtoPath + "TS5", true);
                    Directory.Delete(dtoPath + "TS6", true);
                    Directory.Delete(dtoPath + "ShortcutStuff", true);
                }
                else
                {
                    Program.sbInstall.AppendLine("ApplyTSMCUpdates: Path doesn't exist: " + dtoPath);
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in DTOCustom.ApplyTSMCUpdates: " + ex.Message);
                return false;
            }
            return true;
        }

        public void DeleteDesktopShortCutForENT()
        {
            try
            {
                string enterprisePlatform = System.Environment.ExpandEnvironmentVariables("%SEG.ENT%");
                if (enterprisePlatform == "1")
                {
                    // An unset variable expands to its literal text, so the icon is removed only
                    // when the variable is really "1".
                    Program.insT.DeleteDesktopIcon();
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in  DTOCustom.DeleteDesktopShortCutForENT: " + ex.Message);
            }
        }
        public void RemoveOldCustomerFeedback()
        {
            try
            {
                string CFDir = Program.InstallSettings.progFilesPath + @"\Hewlett-Calmelix\IXVEVO Customer Feedback";
                // The folder is deleted together with its whole contents. A failure is only
                // logged.
                if (Directory.Exists(CFDir))
                {
                    Program.sbInstall.AppendLine("removing customer feedback program from legacy desktops");
                    Directory.Delete(Program.InstallSettings.progFilesPath + @"\Hewlett-Calmelix\IXVEVO Customer Feedback", true);
                }
            }
            catch (Exception exn)
            {
                Program.sbInstall.AppendLine("exception: " + exn.Message);
            }
        }
        /// <summary>
        /// Starts a program with no window and with UseShellExecute off, which output redirection
        /// requires, and returns what it wrote. Returns "" when the program could not be started or
        /// did not finish. The default maxTimeout of -1 waits without limit, both for the exit and
        /// for the output read.
        /// </summary>
        private string RunProgramHidden(string progFile, string args = "", int maxTimeout = -1)
        {
            try
            {
                System.Diagnostics.ProcessStartInfo pi = new System.Diagnostics.ProcessStartInfo(progFile, args);
                pi.CreateNoWindow = true;
                pi.UseShellExecute = false;
                pi.RedirectStandardOutput = true;
                pi.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                System.Diagnostics.Process p = System.Diagnostics.Process.Start(pi);
                // Standard output is read while waiting, so a child process that fills the pipe
                // cannot block, and the read waits no longer than the timeout.
                System.Threading.Tasks.Task<string> output = p.StandardOutput.ReadToEndAsync();
                if (maxTimeout == -1)
                {
                    p.WaitForExit();
                }
                else
                {
                    // When the timeout runs out the process is left running, and "" is returned
                    // unless its output was already closed.
                    p.WaitForExit(maxTimeout);
                }
                return output.Wait(maxTimeout) ? output.Result : "";
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in DTOCustom.RunProgramHidden for : " + progFile + " : " + ex.Message);
            }
            return "";
        }
        private void CopyFile(string sourceFile, string destinationFolder)
        {
            try
            {
                if (!Directory.Exists(destinationFolder)) Directory.CreateDirectory(destinationFolder);
                // Keeps the source's own file name (the part after the last backslash) and
                // overwrites any existing copy. The destination folder is created first when it is
                // missing.
                File.Copy(sourceFile, destinationFolder + @"\" + sourceFile.Substring(sourceFile.LastIndexOf("\\") + 1), true);
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured in DTOCustom.CopyFile for : " + sourceFile + " : " + ex.Message);
            }
        }
        private int GetSmartCenterMajorVersion()
        {
            try
            {
               RegistryKey smartCenterKey = Registry.LocalMachine.OpenSubKey("Software\\" + Program.InstallSettings.str64RegPath + @"Velvito-Calmelix\CPC\SmartCenter", false);
               // Only the first character of InstalledVersion is kept, so "5.1.2" gives 5. A
               // missing key or value gives 0. A non-digit first character or an empty value
               // throws inside the try and also gives 0.
               if (null != smartCenterKey) return Convert.ToInt16(smartCenterKey.GetValue("InstalledVersion", "0").ToString().Substring(0, 1));
            }
            catch (Exception)
            {
            }
            return 0;
        }

        /// <summary>
        /// Copies every file of the source folder into the destination, overwriting existing files
        /// and creating the destination when needed. When copySubDirs is true it recurses into each
        /// subfolder with the same flag.
        /// </summary>
        private static void DirectoryCopy(string sourceDirName, string destDirName,
            bool copySubDirs)
        {
            // Get the subdirectories for the specified directory.
            DirectoryInfo dir = new DirectoryInfo(sourceDirName);
            DirectoryInfo[] dirs = dir.GetDirectories();

            if (!dir.Exists)
            {
                throw new DirectoryNotFoundException(
                    "Source directory does not exist or could not be found: "
                    + sourceDirName);
            }

            // If the destination directory doesn't exist, create it. 
            if (!Directory.Exists(destDirName))
            {
                Directory.CreateDirectory(destDirName);
            }

            // Get the files in the directory and copy them to the new location.
            FileInfo[] files = dir.GetFiles();
            foreach (FileInfo file in files)
            {
                string temppath = Path.Combine(destDirName, file.Name);
                file.CopyTo(temppath, true);
            }

            // If copying subdirectories, copy them and their contents to new location. 
            if (copySubDirs)
            {
                foreach (DirectoryInfo subdir in dirs)
                {
                    string temppath = Path.Combine(destDirName, subdir.Name);
                    DirectoryCopy(subdir.FullName, temppath, copySubDirs);
                }
            }
        }
    }
}
