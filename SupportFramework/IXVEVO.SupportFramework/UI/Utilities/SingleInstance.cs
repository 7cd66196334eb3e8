using System.Diagnostics;

namespace IXVEVO.SupportFramework.UI.Utilities
{
    public static class SingleInstance
    {
        /// <summary>
        /// True when another process of the same name as this one is running.
        /// </summary>
        public static bool isTaskRunning()
        {
            return Process.GetProcessesByName(Process.GetCurrentProcess().ProcessName).Length > 1;
        }
    }
}
