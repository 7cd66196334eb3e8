using System;
using System.IO;
using Forms = System.Windows.Forms;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// The test log of a BasicDiags check: &lt;appDataFolder&gt;\logs\&lt;ProductName&gt;.LOG, appended and closed line by
    /// line, so the check can read it back for its defect code.
    /// </summary>
    public static class BasicDiagsTestLog
    {
        public static string appDataFolder = Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\IXVEVO Support Framework";

        private static string LogFile
        {
            get { return appDataFolder + "\\logs\\" + Forms.Application.ProductName + ".LOG"; }
        }

        /// <summary>
        /// Starts the log of a new run empty.
        /// </summary>
        public static void InitialLogFile()
        {
            Directory.CreateDirectory(appDataFolder + "\\logs");
            File.WriteAllText(LogFile, "");
        }

        public static void WriteLogMessage(string message)
        {
            Directory.CreateDirectory(appDataFolder + "\\logs");
            File.AppendAllText(LogFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + message + Environment.NewLine);
        }
    }
}
