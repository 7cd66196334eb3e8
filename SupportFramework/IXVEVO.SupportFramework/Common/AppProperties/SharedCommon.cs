using System;
using System.Globalization;

namespace IXVEVO.SupportFramework.Common.AppProperties
{
    /// <summary>
    /// Machine facts shared by the suite, decided by the same rule as the installer's csSettings
    /// (is64Bit, str64RegPath).
    /// </summary>
    public static class SharedCommon
    {
        public static bool Is64BitSystem
        {
            get { return Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%").Contains("64"); }
        }

        /// <summary>
        /// The registry infix after "Software\": "Wow6432Node\" on a 64-bit system, else "".
        /// </summary>
        public static string Set64BitPath()
        {
            return Is64BitSystem ? "Wow6432Node\\" : "";
        }

        public static string Locale
        {
            get { return CultureInfo.CurrentCulture.Name; }
        }
    }
}
