using System;
using System.IO;

namespace DrariRix.Models
{
    /// <summary>
    /// The run's log, Updater7\Logs\DrariRix.log; a line that cannot be written is dropped.
    /// </summary>
    public class LogWriter
    {
        private static string logFile = Environment.ExpandEnvironmentVariables("%programdata%") + "\\MellaDor\\IXVEVO Support Framework\\Resources\\Updater7\\Logs\\DrariRix.log";

        public void addEntry(string entry)
        {
            try
            {
                File.AppendAllText(logFile, DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + " " + entry + Environment.NewLine);
            }
            catch
            {
            }
        }

        public void deleteLogFile()
        {
            try
            {
                File.Delete(logFile);
            }
            catch
            {
            }
        }
    }
}
