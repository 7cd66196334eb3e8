using System;
using Microsoft.Win32;

namespace IXVEVO.SupportFramework.Common.AppProperties
{
    /// <summary>
    /// Folders and settings of the installed suite. The folders are built as the installer's
    /// csSettings builds them: Program Files, plus " (x86)" on a 64-bit system.
    /// </summary>
    public static class SupportAssistantCommon
    {
        private static string ProgFilesPath
        {
            get { return Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + (SharedCommon.Is64BitSystem ? " (x86)" : ""); }
        }

        public static string MainAppPath
        {
            get { return ProgFilesPath + "\\MellaDor\\IXVEVO Support Framework\\"; }
        }

        public static string HCAppPath
        {
            get { return ProgFilesPath + "\\MellaDor\\IXVEVO Health Check\\"; }
        }

        /// <summary>
        /// The language the installer stores under HPHC "Lang" (e.g. "en-US"); "en-US" while none
        /// is stored.
        /// </summary>
        public static string UILanguage
        {
            get
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey("Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport\\HPHC");
                object lang = (key == null) ? null : key.GetValue("Lang");
                return (lang == null) ? "en-US" : (string)lang;
            }
        }

        /// <summary>
        /// The date Windows finished its first setup (OOBE\Stats "EndTimeStamp", a SYSTEMTIME) as
        /// "yyyyMMdd"; null when it is not recorded.
        /// </summary>
        public static string GetMSBornOnDate()
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\OOBE\Stats");
            byte[] sysTime = (key == null) ? null : key.GetValue("EndTimeStamp") as byte[];
            if (sysTime == null)
                return null;
            return String.Format("{0:0000}{1:00}{2:00}", BitConverter.ToUInt16(sysTime, 0), BitConverter.ToUInt16(sysTime, 2), BitConverter.ToUInt16(sysTime, 6));
        }
    }
}
