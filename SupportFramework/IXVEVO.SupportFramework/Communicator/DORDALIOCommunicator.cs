using System.Diagnostics;

namespace IXVEVO.SupportFramework.Communicator
{
    /// <summary>
    /// Requests to the running main app (GARRIRA.exe), made through its windows.
    /// </summary>
    public class DORDALIOCommunicator : IHPSACommunicator
    {
        /// <summary>
        /// The main app keeps no busy state that another process can read, so it is idle for the caller.
        /// </summary>
        public bool IsIdle()
        {
            return true;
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
