using System;
using IXVEVO.SupportFramework.GARRIRAReporting;

namespace IXVEVO.SupportFramework.Utilities.Contact
{
    /// <summary>
    /// The contact app's usage report, sent through the opt-in usage report on exit.
    /// </summary>
    public static class Report
    {
        /// <summary>
        /// requestKind: 1 for a new request, 2 for an active session.
        /// </summary>
        public static void SendReport(string serviceName, int requestKind, string problemDescription, DateTime appStartTime)
        {
            TimeSpan elapsed = DateTime.Now - appStartTime;
            string[] values = { "ContactTechnicalSupport", serviceName, requestKind.ToString(), problemDescription,
                                String.Format("{0:00}.{1:00}.{2:00}.{3:00}", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds) };
            ApplicationData data = new ApplicationData();
            for (int i = 0; i < values.Length; i++)
                data.addProperty(new _Property { Value = values[i], Index = i, Type = "a" });
            new Reporting().sendReport(data, 0);
        }
    }
}
