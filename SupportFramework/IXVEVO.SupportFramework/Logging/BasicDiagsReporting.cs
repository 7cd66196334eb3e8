using System.IO;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.Logging
{
    public static class BasicDiagsReporting
    {
        /// <summary>
        /// In test mode, the defect code a tester has written to &lt;appDataFolder&gt;\&lt;resourceName&gt;_DefectCode.txt;
        /// "" when there is none (the real check then runs).
        /// </summary>
        public static string GetSimulatedDefectCode(string resourceName)
        {
            string file = BasicDiagsTestLog.appDataFolder + "\\" + resourceName + "_DefectCode.txt";
            return File.Exists(file) ? File.ReadAllText(file).Trim() : string.Empty;
        }

        /// <summary>
        /// The suite's program folder, ending in "\".
        /// </summary>
        public static string GetDORDALIOPath()
        {
            return SupportAssistantCommon.MainAppPath;
        }
    }
}
