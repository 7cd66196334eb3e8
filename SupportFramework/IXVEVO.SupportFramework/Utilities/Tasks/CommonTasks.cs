using System.Collections.Generic;
using System.Diagnostics;

namespace IXVEVO.SupportFramework.Utilities.Tasks
{
    public static class CommonTasks
    {
        private static Dictionary<string, string> redirectors = new Dictionary<string, string>
        {
            { "DordalioCountrySites", "http://support.example/go/assistant" }
        };

        /// <summary>
        /// Opens the web page of a redirector key in the default browser.
        /// </summary>
        public static void LaunchRedirector(string redirectorKey)
        {
            Process.Start(redirectors[redirectorKey]);
        }
    }
}
