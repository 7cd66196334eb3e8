using System;
using System.IO;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// Appends timestamped lines to &lt;MainAppPath&gt;Logs\&lt;program&gt;.log. A line that cannot be
    /// written is dropped.
    /// </summary>
    public class DebugLogger
    {
        private string logFolder = SupportAssistantCommon.MainAppPath + "Logs";
        private string logName = Path.GetFileNameWithoutExtension(AppDomain.CurrentDomain.FriendlyName) + ".log";

        public void LogMessage(string message)
        {
            try
            {
                Directory.CreateDirectory(logFolder);
                File.AppendAllText(logFolder + "\\" + logName, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + message + Environment.NewLine);
            }
            catch
            {
            }
        }
    }
}
