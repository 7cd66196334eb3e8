using System;
using System.Xml;

namespace DrariRix.Models
{
    /// <summary>
    /// One update action of a run for the usage report: closeSaveSession adds it as an "Action" element to the report
    /// template Updater7\update.xml that CommonFunctions builds before each action, and keeps that report as one line of
    /// %ProgramData%\MellaDor\IXVEVO Support Framework\Reports\UpdateReport.log (as Reporting keeps usage reports).
    /// </summary>
    internal class csSession
    {
        internal enum ActionTypeEnum { Update, Patch }
        internal enum ActionImportanceEnum { Critical }
        internal enum ActionSourceEnum { ActiveCheck }
        internal enum ActionStatusEnum { NoAction, Applied }

        internal string ActionGuid { get; set; }
        internal string ActionName { get; set; }
        internal string ActionSoftPaq { get; set; }
        internal ActionTypeEnum ActionType { get; set; }
        internal ActionImportanceEnum ActionImportance { get; set; }
        internal ActionSourceEnum ActionSource { get; set; }
        internal ActionStatusEnum ActionStatus { get; set; }
        internal FixableIssues.IssueResult ActionResult { get; set; }
        internal FixableIssues.IssueResultSubCode ActionResultSubCode { get; set; }
        private string strOtherCode, strOtherDescription;

        /// <summary>
        /// A result code outside FixableIssues (an installer's exit code) and its text.
        /// </summary>
        internal void addActionInfo(string strCode, string strDescription)
        {
            strOtherCode = strCode;
            strOtherDescription = strDescription;
        }

        internal void closeSaveSession()
        {
            string templatePath = System.IO.Path.GetDirectoryName(GlobalDataClass.XMLfilePath) + "\\update.xml";
            XmlDocument xDoc = new XmlDocument();
            xDoc.Load(templatePath);
            XmlElement action = xDoc.CreateElement("element");
            action.SetAttribute("name", "Action");
            action.SetAttribute("type", "Action");
            string[,] attributes = { { "Guid", ActionGuid }, { "Name", ActionName }, { "SoftPaq", ActionSoftPaq }, { "Type", ActionType.ToString() },
                { "Importance", ActionImportance.ToString() }, { "Source", ActionSource.ToString() }, { "Status", ActionStatus.ToString() },
                { "Result", ActionResult.ToString() }, { "ResultSubCode", ActionResultSubCode.ToString() }, { "OtherCode", strOtherCode }, { "OtherDescription", strOtherDescription } };
            for (int i = 0; i < attributes.GetLength(0); i++)
            {
                XmlElement attribute = xDoc.CreateElement("attribute");
                attribute.SetAttribute("name", attributes[i, 0]);
                attribute.SetAttribute("value", attributes[i, 1]);
                action.AppendChild(attribute);
            }
            xDoc.DocumentElement.AppendChild(action);
            xDoc.Save(templatePath);
            string folder = Environment.GetEnvironmentVariable("ProgramData") + "\\MellaDor\\IXVEVO Support Framework\\Reports";
            System.IO.Directory.CreateDirectory(folder);
            System.IO.File.AppendAllText(folder + "\\UpdateReport.log", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "\t" + xDoc.DocumentElement.OuterXml + Environment.NewLine);
        }
    }
}
