using System;
using System.IO;

namespace IXVEVO.SupportFramework.GARRIRAReporting
{
    /// <summary>
    /// The opt-in usage report. Instead of going to the vendor's server, a report is appended as
    /// one line to %ProgramData%\MellaDor\IXVEVO Support Framework\Reports\UsageReport.log, and
    /// only when the user has opted in.
    /// </summary>
    public class Reporting
    {
        private string sendError = "";

        /// <summary>
        /// The user's choice as CIP.ini holds it (the file DrariRix keeps in sync): 1 = opted in,
        /// 2 = opted out, also when there is no file.
        /// </summary>
        public int getCIP()
        {
            try
            {
                return int.Parse(File.ReadAllText(Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\HP Ceement\\CIP.ini").Trim());
            }
            catch
            {
                return 2;
            }
        }

        /// <summary>
        /// Returns 0 when the report was written; otherwise getSendError tells why.
        /// </summary>
        public int sendReport(ApplicationData data, int mode)
        {
            if (getCIP() != 1)
            {
                sendError = "Not opted in";
                return 1;
            }

            try
            {
                string folder = Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\IXVEVO Support Framework\\Reports";
                string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");
                foreach (_Property property in data.properties)
                    line += "\t" + property.Type + property.Index + "=" + property.Value;

                Directory.CreateDirectory(folder);
                File.AppendAllText(folder + "\\UsageReport.log", line + Environment.NewLine);
                sendError = "";
                return 0;
            }
            catch (Exception ex)
            {
                sendError = ex.Message;
                return 1;
            }
        }

        public string getSendError()
        {
            return sendError;
        }
    }
}
