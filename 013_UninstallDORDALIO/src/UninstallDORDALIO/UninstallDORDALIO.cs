/*
 * Supplies paths, version and localized text for an uninstaller, and removes leftover Start Menu
 * shortcuts. csSettings derives a registry prefix and a Program Files folder from the processor
 * architecture, caching both on first read. It uses them to build install folder paths and to read
 * the installed version from the registry. getResourceTranslation reads text from an embedded XML
 * resource by language and name. DTOCustom deletes three fixed shortcuts and ignores any that are
 * absent or cannot be removed.
 */
using System;
using System.Linq;
using System.Reflection;
using System.Xml;
using Microsoft.Win32;
using WF = System.Windows.Forms;

namespace UninstallDORDALIO
{
    class csSettings
    {
        private XmlDocument document;
        private string m_str64RegPath;
        private string m_progFilesPath;

        /// <summary>
        /// True when PROCESSOR_ARCHITECTURE contains 64, for example AMD64 gives true and x86 gives
        /// false; it is read fresh on each access.
        /// </summary>
        internal bool is64Bit
        {
            get
            {
                return Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%").Contains("64");
            }
        }

        internal string str64RegPath
        {
            get
            {
                if (m_str64RegPath == null)
                {
                    // Cached on first read; the 64-bit value gives paths like
                    // Software\Wow6432Node\MellaDor\HPActiveSupport.
                    m_str64RegPath = is64Bit ? @"Wow6432Node\" : "";
                }

                return m_str64RegPath;
            }
        }

        internal string progFilesPath
        {
            get
            {
                if (m_progFilesPath == null)
                {
                    // Example: with ProgramFiles at C:\Program Files on a 64-bit machine this
                    // yields C:\Program Files (x86); the result is computed once and cached.
                    m_progFilesPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + (is64Bit ? " (x86)" : "");
                }

                return m_progFilesPath;
            }
        }

        /// <summary>
        /// The folder getters all end in a backslash, so a file name can be appended directly.
        /// </summary>
        internal string getMainAppPath()
        {
            return progFilesPath + @"\MellaDor\IXVEVO Support Framework\";
        }

        internal string getHCAppPath()
        {
            return progFilesPath + @"\MellaDor\IXVEVO Health Check\";
        }

        internal string getSharedAppPath()
        {
            return progFilesPath + @"\MellaDor\Shared\";
        }

        internal string getAppVersion()
        {
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\" + str64RegPath + @"MellaDor\HPActiveSupport");
                object obj = key.GetValue("Version", "0.0.0.0");
                key.Close();
                return (string)obj;
            }
            catch 
            {
                return "0.0.0.0";
            }
        }

        /// <summary>
        /// Returns the inner text at language/strKey under the root of the embedded
        /// Uninstall_Localize.xml, taking the language from Tasks.getAslLanguage(); any failure,
        /// including a missing node, returns an empty string.
        /// </summary>
        internal string getResourceTranslation(string strKey)
        {
            try
            {
                document = new XmlDocument();
                // With XmlResolver null, no external entities or DTDs are fetched while the XML is
                // parsed.
                document.XmlResolver = null;

                if (document.ChildNodes.Count < 1)
                {
                    using (System.IO.Stream strmFileTable = Assembly.GetExecutingAssembly().GetManifestResourceStream("UninstallDORDALIO.Uninstall_Localize.xml"))
                    {
                        System.IO.StreamReader readerTable = new System.IO.StreamReader(strmFileTable);

                        document.LoadXml(readerTable.ReadToEnd());
                    }
                }

                // Example: language en and key Title select the first en/Title element under the
                // root.
                return document.DocumentElement.SelectSingleNode(Tasks.getAslLanguage() + @"/" + strKey).InnerText;
            }
            catch
            {
                return "";
            }
        }
    }

    class DTOCustom
    {
        /// <summary>
        /// Removes Updates.lnk from two all-users Start Menu folders and ResMon.lnk from one of
        /// them, each through its own independent call.
        /// </summary>
        internal static void deleteShortCuts()
        {
            string commonStartMenu = Environment.GetFolderPath(Environment.SpecialFolder.CommonPrograms);
            //TouchSmart Apps Menu
            string touchsmartDirectory = commonStartMenu + @"\IXVEVO TouchSmart\More IXVEVO TouchSmart Apps\";
            string magicCanvasDirectory = commonStartMenu + @"\IXVEVO Magic Canvas\";
            string updatesShortcut = "Updates.lnk";
            string resMonShortcut = "ResMon.lnk";
            deleteShortcutIfExists(touchsmartDirectory + updatesShortcut);
            deleteShortcutIfExists(magicCanvasDirectory + updatesShortcut);
            deleteShortcutIfExists(touchsmartDirectory + resMonShortcut);
        }

        /// <summary>
        /// Missing files are skipped and any delete error is swallowed, so one failed shortcut does
        /// not stop the others.
        /// </summary>
        internal static void deleteShortcutIfExists(string shortcutFile)
        {
            try
            {
                if (System.IO.File.Exists(shortcutFile))
                    System.IO.File.Delete(shortcutFile);
            }
            catch (Exception)
            { }
        }
    }
}
