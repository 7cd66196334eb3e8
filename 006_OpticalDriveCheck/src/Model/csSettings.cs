using System.Diagnostics;
using System.IO;
using System.Reflection;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.GARRIRAReporting;
using IXVEVO.SupportFramework.Localization;

namespace OpticalDriveCheck.Model
{
    /// <summary>
    /// Texts, folders, the solution viewer and the usage report sent on exit.
    /// </summary>
    internal class csSettings
    {
        private Reporting sessionReporting = new Reporting();

        /// <summary>
        /// The suite's text for the key (the media names GetProfileTypeIndexString gives are keys).
        /// </summary>
        internal string getResourceTranslation(string strKey)
        {
            return Translations.Instance.GetTranslationFromKey(strKey);
        }

        internal string getAppPath()
        {
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }

        /// <summary>
        /// Opens the support assistant's solution viewer at the help topic, read from the MAML
        /// folder given.
        /// </summary>
        internal void launchSolutionViewer(string topicId, string mamlFolder)
        {
            Process.Start(SupportAssistantCommon.MainAppPath + "GARRIRA.exe", "/L SolutionViewer " + topicId + " \"" + mamlFolder + "\"");
        }

        /// <summary>
        /// Sends the tool's name (a0), version (a1), "0" (a2) and result code (a5), the fields of the
        /// suite's other reports, when the user has opted in; returns why nothing was sent, or "".
        /// </summary>
        public string sendReportData(string appName, string resultString)
        {
            if (sessionReporting.getCIP() != 1)
                return "";

            ApplicationData data = new ApplicationData();
            string[] values = { appName, Assembly.GetExecutingAssembly().GetName().Version.ToString(), "0", resultString };
            for (int i = 0; i < values.Length; i++)
            {
                _Property property = new _Property();
                property.Value = values[i];
                property.Index = (i < 3) ? i : 5;
                property.Type = "a";
                data.addProperty(property);
            }
            sessionReporting.sendReport(data, 0);
            return sessionReporting.getSendError();
        }
    }
}
