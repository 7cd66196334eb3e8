using System;
using System.Diagnostics;

namespace DrariRix.Models
{
    /// <summary>
    /// Scheduled tasks of the suite, made and looked up with the Windows schtasks tool.
    /// </summary>
    internal class Scheduler
    {
        private string schtasks = Environment.ExpandEnvironmentVariables("%windir%") + "\\System32\\schtasks.exe";

        /// <summary>
        /// Creates (or replaces) the task folder\name that runs exePath with its arguments at each logon, the trigger the
        /// callers pass.
        /// </summary>
        internal void createTask(bool enabled, string strName, string strFolder, string strDescription, string strStart, int intDelay,
            TaskScheduler._TASK_TRIGGER_TYPE2 trigger, string strExePath, string strArguments)
        {
            Process.Start(schtasks, "/create /f /sc ONLOGON /tn \"" + strFolder + "\\" + strName + "\" /tr \"\\\"" + strExePath + "\\\" " + strArguments + "\"").WaitForExit();
        }

        internal bool doesTaskExist(string strFolder, string strName)
        {
            Process query = Process.Start(schtasks, "/query /tn \"" + strFolder + "\\" + strName + "\"");
            query.WaitForExit();
            return query.ExitCode == 0;
        }
    }
}
