using System;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Common.AppProperties;

namespace IXVEVO.SupportFramework.Logging
{
    /// <summary>
    /// A one-check diagnostic program (BasicDiags): the program stores its check as "diagObj" in the application
    /// properties, and BasicDiagsWindow runs RunDiagnostic and shows TCResults. The check's vendor tools lie in its
    /// program folder, &lt;GetDORDALIOPath()&gt;Resources\&lt;resourceName&gt;\, where they also run.
    /// </summary>
    public abstract class BasicDiagsModelBase
    {
        protected static string resourceName = string.Empty;

        public BasicDiagsResultsData TCResults = new BasicDiagsResultsData();

        public abstract void RunDiagnostic();

        /// <summary>
        /// The time the check takes, in ms, for the progress display.
        /// </summary>
        public abstract int GetDiagDuration();

        public abstract void IssueGarriraException(Exception exMsg);

        public abstract void WriteLoggerMsg(string exMsg);

        public abstract string GetShortDiagCode();

        /// <summary>
        /// Runs a vendor tool of the check and returns what it printed.
        /// </summary>
        protected static string RunDiagTest(string exeName, string arguments)
        {
            string folder = Path.GetFullPath(BasicDiagsReporting.GetDORDALIOPath() + "Resources\\" + resourceName);
            Process proc = new Process();
            proc.StartInfo.FileName = Path.Combine(folder, exeName);
            proc.StartInfo.Arguments = arguments;
            proc.StartInfo.WorkingDirectory = folder;
            proc.StartInfo.CreateNoWindow = true;
            proc.StartInfo.UseShellExecute = false;
            proc.StartInfo.RedirectStandardOutput = true;
            proc.Start();
            string output = proc.StandardOutput.ReadToEnd();
            proc.WaitForExit();
            return output;
        }

        /// <summary>
        /// True when the suite's "TestMode" setting is 1: the check then takes a simulated defect code.
        /// </summary>
        protected bool GetTestModeSetting()
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey("Software\\" + SharedCommon.Set64BitPath() + "MellaDor\\HPActiveSupport");
            return key != null && Convert.ToString(key.GetValue("TestMode")) == "1";
        }

        /// <summary>
        /// The check's node (named by resourceName) of the resource checks file; null when the file is missing or
        /// unreadable.
        /// </summary>
        protected XmlNode LoadResourceChecksFile(string path)
        {
            try
            {
                XmlDocument checks = new XmlDocument();
                checks.Load(path);
                return checks.DocumentElement.SelectSingleNode(resourceName);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Records a pass in the test log.
        /// </summary>
        protected void UpdateDiagStatus()
        {
            BasicDiagsTestLog.WriteLogMessage(GetShortDiagCode() + " " + TCResults.DiagResultType);
        }

        /// <summary>
        /// Takes the defect code as the failure ID the window shows.
        /// </summary>
        protected void GetErrorCode(string defectCode)
        {
            TCResults.DiagResultText1 = defectCode;
        }

        /// <summary>
        /// Records a fail and its defect code in the test log.
        /// </summary>
        protected void ProcessErrorCode(string defectCode)
        {
            BasicDiagsTestLog.WriteLogMessage(GetShortDiagCode() + " " + TCResults.DiagResultType + " " + defectCode);
        }
    }
}
