using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Management;
using System.Security.AccessControl;
using System.Security.Principal;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration;
using Microsoft.Win32;

namespace DrariRix.Models
{
    /// <summary>
    /// The updater's settings: texts, the suite's folders and scheduled tasks, and the machine facts that the report
    /// template (update.xml) carries, read from WMI and the suite's registry key.
    /// </summary>
    internal class csSettings
    {
        private static IXVEVO.SupportFramework.Localization.Translations translations;
        internal static string ProductNumber = "", OSName = "", OS_SKU = "", Architecture = "", SPVersion = "", ManufacturingDate = "";

        /// <summary>
        /// Loads the suite's texts for the UI language; the pages read them through getResourceTranslation.
        /// </summary>
        internal void setTranslationFiles()
        {
            translations = IXVEVO.SupportFramework.Localization.Translations.Instance;
        }

        internal string getResourceTranslation(string strKey)
        {
            return translations.GetTranslationFromKey(strKey);
        }

        internal string getAslLanguage()
        {
            return SupportAssistantCommon.UILanguage;
        }

        internal string getMainAppPath()
        {
            return SupportAssistantCommon.MainAppPath;
        }

        /// <summary>
        /// Deletes a task of the suite's task folder, \MellaDor\IXVEVO Support Assistant.
        /// </summary>
        internal void deleteTask(string strTaskName)
        {
            Process schtasks = Process.Start(Environment.ExpandEnvironmentVariables("%windir%") + "\\System32\\schtasks.exe", "/delete /tn \"\\MellaDor\\IXVEVO Support Assistant\\" + strTaskName + "\" /f");
            schtasks.WaitForExit();
        }

        internal static bool isTaskRunning(string strProcessName)
        {
            return Process.GetProcessesByName(strProcessName).Length > 0;
        }

        internal static void getSysInformation()
        {
            ProductNumber = wmiValue("root\\wmi", "MS_SystemInformation", "SystemSKU");
            ManufacturingDate = SupportAssistantCommon.GetMSBornOnDate() ?? "";
        }

        internal static void getOSInformation()
        {
            OSName = wmiValue("root\\cimv2", "Win32_OperatingSystem", "Name").Split('|')[0];
            OS_SKU = wmiValue("root\\cimv2", "Win32_OperatingSystem", "OperatingSystemSKU");
            Architecture = wmiValue("root\\cimv2", "Win32_OperatingSystem", "OSArchitecture");
            SPVersion = wmiValue("root\\cimv2", "Win32_OperatingSystem", "ServicePackMajorVersion");
        }

        internal static string getBiosInfo()
        {
            return wmiValue("root\\cimv2", "Win32_BIOS", "SMBIOSBIOSVersion");
        }

        internal static string getGARRIRAVersion()
        {
            return Convert.ToString(Registry.GetValue("HKEY_LOCAL_MACHINE\\Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport", "Version", ""));
        }

        internal static string getLocaleName(string strCulture)
        {
            return new CultureInfo(strCulture).Name;
        }

        /// <summary>
        /// The opt-in level the installer stores (HPHC "Install": 1, 2 or 3), 0 while none is stored.
        /// </summary>
        internal static int getOptinLevel()
        {
            int level;
            int.TryParse(Convert.ToString(Registry.GetValue("HKEY_LOCAL_MACHINE\\Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC", "Install", "")), out level);
            return level;
        }

        /// <summary>
        /// The objects the detection found (the fields of GlobalDataClass.strArrayGARRIRADetectObjectList).
        /// </summary>
        internal static string getUpdateData()
        {
            return string.Join(",", GlobalDataClass.strArrayGARRIRADetectObjectList);
        }

        internal static string getLocation()
        {
            return Helper.GetCurrentLocation();
        }

        internal static DateTime getCurrentDate()
        {
            return DateTime.UtcNow;
        }

        /// <summary>
        /// Gives users full control of the updater's data files (status file and report template), as the report
        /// template gets when it is made.
        /// </summary>
        internal static void AddFileSecurityToProgramDataFiles()
        {
            foreach (string file in Directory.GetFiles(Path.GetDirectoryName(GlobalDataClass.XMLfilePath), "*.xml"))
            {
                FileInfo fi = new FileInfo(file);
                FileSecurity acl = fi.GetAccessControl();
                acl.AddAccessRule(new FileSystemAccessRule(new SecurityIdentifier(WellKnownSidType.BuiltinUsersSid, null), FileSystemRights.FullControl, AccessControlType.Allow));
                fi.SetAccessControl(acl);
            }
        }

        private static string wmiValue(string strScope, string strClass, string strProperty)
        {
            foreach (ManagementObject obj in new ManagementObjectSearcher(strScope, "SELECT * FROM " + strClass).Get())
                return Convert.ToString(obj[strProperty]);
            return "";
        }
    }
}
