using System.Diagnostics;

namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// Requests to the running main app (GARRIRA.exe), made through its windows.
    /// </summary>
    public class DORDALIOCommunicator : IHPSACommunicator
    {
        /// <summary>
        /// The main app is idle when no GARRIRA process is running.
        /// </summary>
        public bool IsIdle()
        {
            return Process.GetProcessesByName("GARRIRA").Length == 0;
        }

        /// <summary>
        /// Asks every running main app to close, as its own window close does, so that it ends its work cleanly.
        /// </summary>
        public void CloseSafely()
        {
            foreach (Process app in Process.GetProcessesByName("GARRIRA"))
                app.CloseMainWindow();
        }
    }
}
