/*
 * Reads a diagnostic results XML file into read-only string properties, supplies localization and
 * text-direction helpers, and builds and sends a usage report for the session. loadTestResultsXml
 * must run before the result properties are read. DeviceProperties and DebugProperties split
 * fields that stay null until then, so reading them earlier throws. sendReportData gathers
 * numbered properties of types "a", "d", "e" and "p" from the shared diagnostics object into one
 * ApplicationData held per csSettings instance, together with any tracking entries added through
 * addTracking. It then hands that data to Reporting.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Windows;
using System.Windows.Data;
using System.Xml;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.GARRIRAReporting;

namespace HardDriveCheck.Model
{
    internal class csSettings
    {
        internal const int OK = 0;

        private string diagModuleName;
        private string diagModuleDescription;
        private string diagModuleVersion;
        private string diagModuleWebAddress;
        private string diagModuleCLSid;
        private string diagModulePriority;
        private string testStartTime;
        private string testCompletionTime;
        private string testState;
        private string percentComplete;
        private string estimatedTimeofPerforming;
        private string hpdomExecutionTime;
        private string hpdomDiagnosticName;
        private string hpdomResultCode;
        private string hpdomStatus;
        private string hpdomNumDevices;
        private string hpdomDeviceTested;
        private string deviceProperties;
        private string debugProperties;
        /// <summary>
        /// Next index for addTracking's "b" properties. It starts at 0 for each csSettings instance
        /// and goes up by one per call.
        /// </summary>
        private int propertyCount;

        /// <summary>
        /// Both objects live as long as this instance. Tracking entries and report properties
        /// therefore accumulate in the same sessionReportingData and travel in a single report.
        /// </summary>
        private Reporting sessionReporting = new Reporting();
        private ApplicationData sessionReportingData = new ApplicationData();
        private List<_Property> properties = new List<_Property>();

        public csSettings()
        {
        }

        public string[] DeviceProperties
        {
            // Splits on commas with no trimming or removal of empty entries. "a,,b" gives three
            // items with an empty middle one, and an empty field gives one empty item.
            get { return deviceProperties.Split(new char[] { ',' }); }
        }

        public string[] DebugProperties
        {
            get { return debugProperties.Split(new char[] { ',' }); }
        }

        public string DiagModuleName
        {
            get { return diagModuleName; }
        }

        public string DiagModuleDescription
        {
            get { return diagModuleDescription; }
        }

        public string DiagModuleVersion
        {
            get { return diagModuleVersion; }
        }

        public string DiagModuleWebAddress
        {
            get { return diagModuleWebAddress; }
        }

        public string DiagModuleCLSid
        {
            get { return diagModuleCLSid; }
        }

        public string DiagModulePriority
        {
            get { return diagModulePriority; }
        }

        public string TestStartTime
        {
            get { return testStartTime; }
        }

        public string TestCompletionTime
        {
            get { return testCompletionTime; }
        }

        public string TestState
        {
            get { return testState; }
        }

        public string PercentComplete
        {
            get { return percentComplete; }
        }

        public string EstimatedTimeofPerforming
        {
            get { return estimatedTimeofPerforming; }
        }

        public string HpdomExecutionTime
        {
            get { return hpdomExecutionTime; }
        }

        public string HpdomDiagnosticName
        {
            get { return hpdomDiagnosticName; }
        }

        /// <summary>
        /// Parses the stored text as hexadecimal. "1A" gives 26 and a missing (null) value gives 0,
        /// while text that is not hex throws FormatException.
        /// </summary>
        public int HpdomResultCode
        {
            get { return Convert.ToInt32(hpdomResultCode, 16); }
        }

        public string HpdomStatus
        {
            get { return hpdomStatus; }
        }

        public string HpdomNumDevices
        {
            get { return hpdomNumDevices; }
        }

        public string HpdomDeviceTested
        {
            get { return hpdomDeviceTested; }
        }

        /// <summary>
        /// Walks root/diagModule for its attributes, then diagModule/_1 for timing and state, then
        /// _1/TestResult for the numbered children _1 to _7, skipping _5. A missing diagModule, _1
        /// or TestResult element throws on dereference. A missing attribute or leaf element only
        /// leaves its field null.
        /// </summary>
        private void loadStandardProperties(XmlDocument xdoc)
        {
            XmlNode root = xdoc.DocumentElement;
            XmlNode diagModule = root.SelectSingleNode("diagModule");
            XmlAttributeCollection attributes = diagModule.Attributes;

            diagModuleName = getValue(attributes["name"]);
            diagModuleDescription = getValue(attributes["description"]);
            diagModuleVersion = getValue(attributes["version"]);
            diagModuleWebAddress = getValue(attributes["Web_address"]);
            diagModulePriority = getValue(attributes["Priority"]);
            diagModuleCLSid = getValue(attributes["CLS_ID"]);

            XmlNode test = diagModule.SelectSingleNode("_1");
            testStartTime = getValue(test.SelectSingleNode("TestStartTime"));
            testCompletionTime = getValue(test.SelectSingleNode("TestCompletionOfTime"));
            testState = getValue(test.SelectSingleNode("TestState"));
            percentComplete = getValue(test.SelectSingleNode("PercentComplete"));
            estimatedTimeofPerforming = getValue(test.SelectSingleNode("EstimatedTimeOfPerforming"));

            XmlNode testResult = test.SelectSingleNode("TestResult");
            hpdomExecutionTime = getValue(testResult.SelectSingleNode("_1"));
            hpdomDiagnosticName = getValue(testResult.SelectSingleNode("_2"));
            hpdomResultCode = getValue(testResult.SelectSingleNode("_3"));
            hpdomStatus = getValue(testResult.SelectSingleNode("_4"));
            hpdomNumDevices = getValue(testResult.SelectSingleNode("_6"));
            hpdomDeviceTested = getValue(testResult.SelectSingleNode("_7"));
        }

        /// <summary>
        /// Reads the TestResult children _80 and _90 as the comma-separated lists behind
        /// DeviceProperties and DebugProperties. It needs the same intermediate elements as
        /// loadStandardProperties.
        /// </summary>
        private void loadCustomProperties(XmlDocument xdoc)
        {
            XmlNode root = xdoc.DocumentElement;
            XmlNode diagModule = root.SelectSingleNode("diagModule");
            XmlNode test = diagModule.SelectSingleNode("_1");
            XmlNode testResult = test.SelectSingleNode("TestResult");

            deviceProperties = getValue(testResult.SelectSingleNode("_80"));
            debugProperties = getValue(testResult.SelectSingleNode("_90"));
        }

        internal void loadTestResultsXml(string filename)
        {
            XmlDocument xdoc = new XmlDocument();
            // With no resolver, the document loads without fetching external DTDs or entities.
            xdoc.XmlResolver = null;
            xdoc.Load(filename);
            // Standard properties load first, so a tree that lacks the required elements throws
            // before the custom ones are read and leaves them null.
            loadStandardProperties(xdoc);
            loadCustomProperties(xdoc);
        }

        /// <summary>
        /// Both getValue overloads turn an absent attribute or node into null instead of throwing,
        /// so optional entries simply stay unset.
        /// </summary>
        private string getValue(XmlAttribute att)
        {
            if (att != null)
                return att.Value;
            return null;
        }

        private string getValue(XmlNode node)
        {
            if (node != null)
                return node.InnerText;
            return null;
        }

        internal void setTranslationFiles()
        {
            // FindResource throws when the key is absent. A resource of another type becomes null
            // through the as cast, and the next line then throws.
            XmlDataProvider provider = Application.Current.FindResource("DorroRen_Trans") as XmlDataProvider;
            // A UI language with no texts here takes the en-US texts, as the framework's Translations does.
            provider.XPath = "DorroRen_LOCALIZE/" + SupportAssistantCommon.UILanguage + " | DorroRen_LOCALIZE[not(" + SupportAssistantCommon.UILanguage + ")]/en-US";
            // Stores the provider's document for getResourceTranslation, so setTranslationFiles
            // must run before any lookup.
            Application.Current.Properties["DorroRen_Loc"] = provider.Document;
        }

        /// <summary>
        /// Looks the key up only under the current UI language element, with no en-US fallback;
        /// language "fr-FR" and key "X" select fr-FR/X. Any failure, including a missing document
        /// or key, records 107 in the diagnostics object's GarriraExecutionStatus and returns an
        /// empty string. HandleAppExit later sends that status as the report result.
        /// </summary>
        internal string getResourceTranslation(string strKey)
        {
            try
            {
                XmlDocument locDoc = (XmlDocument)(Application.Current.Properties["DorroRen_Loc"]);
                return locDoc.DocumentElement.SelectSingleNode(SupportAssistantCommon.UILanguage + "/" + strKey).InnerText;
            }
            catch
            {
                csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);
                testDiag.GarriraExecutionStatus = 107;
                return "";
            }
        }

        /// <summary>
        /// A UI language starting with "ar" or "he" yields RightToLeft. "he-IL" and "ar-SA" do,
        /// while "en-US" does not.
        /// </summary>
        internal FlowDirection flowDirection()
        {
            string language = SupportAssistantCommon.UILanguage;

            if (language.StartsWith("ar") || language.StartsWith("he"))
                return FlowDirection.RightToLeft;

            return FlowDirection.LeftToRight;
        }

        internal bool IsHebrew()
        {
            string language = SupportAssistantCommon.UILanguage;
            return language.StartsWith("he");
        }

        /// <summary>
        /// Returns the argument after the first /p or -p switch, matched case-insensitively, as it
        /// was typed. It falls back to "0" when the switch is absent, has no following argument, is
        /// not an unsigned integer, or exceeds 99. For example, "/P 7" gives "7", "-p 007" keeps
        /// "007", and "-p 150" and "-p x" give "0".
        /// </summary>
        private string getLaunchPoint()
        {
            string launchPoint = "0";
            string[] args = Environment.GetCommandLineArgs();

            for (int i = 0; i < args.Length; i++)
            {
                string arg = args[i];

                if (arg.ToLower().Equals("/p") || arg.ToLower().Equals("-p"))
                {
                    if (args.Length <= i + 1)
                        break;

                    launchPoint = args[i + 1];

                    uint value;
                    if (!uint.TryParse(launchPoint, out value))
                    {
                        launchPoint = "0";
                        break;
                    }

                    if (value > 99)
                        launchPoint = "0";

                    break;
                }
            }

            return launchPoint;
        }

        /// <summary>
        /// Adds a "b" property whose value is the UI index in decimal, with indexes 0, 1, 2 in call
        /// order on this instance.
        /// </summary>
        public void addTracking(int uiIndex)
        {
            _Property trackingProperty = new _Property();
            trackingProperty.Value = uiIndex.ToString();
            trackingProperty.Index = propertyCount++;
            trackingProperty.Type = "b";
            sessionReportingData.addProperty(trackingProperty);
        }

        public string sendReportData(string appName, string resultString, DateTime sessionStartTime)
        {
            // Sends nothing and returns an empty string unless getCIP() reports 1.
            if (sessionReporting.getCIP() != 1)
                return "";

            try
            {
                csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);

                _Property appNameProperty = new _Property();
                appNameProperty.Value = appName;
                // The "a" header properties take fixed indexes 0 to 5. These are the application
                // name, assembly version, the constant "0", launch point, duration and result.
                appNameProperty.Index = 0;
                appNameProperty.Type = "a";

                _Property versionProperty = new _Property();
                versionProperty.Value = Assembly.GetExecutingAssembly().GetName().Version.ToString();
                versionProperty.Index = 1;
                versionProperty.Type = "a";

                _Property reservedProperty = new _Property();
                reservedProperty.Value = "0";
                reservedProperty.Index = 2;
                reservedProperty.Type = "a";

                _Property launchPointProperty = new _Property();
                launchPointProperty.Value = getLaunchPoint();
                launchPointProperty.Index = 3;
                launchPointProperty.Type = "a";

                TimeSpan elapsed = DateTime.Now - sessionStartTime;

                _Property durationProperty = new _Property();
                durationProperty.Value = String.Format("{0:00}.{1:00}.{2:00}.{3:00}", elapsed.Days, elapsed.Hours, elapsed.Minutes, elapsed.Seconds);
                durationProperty.Index = 4;
                durationProperty.Type = "a";

                _Property resultProperty = new _Property();
                resultProperty.Value = resultString;
                resultProperty.Index = 5;
                resultProperty.Type = "a";

                sessionReportingData.addProperty(appNameProperty);
                sessionReportingData.addProperty(versionProperty);
                sessionReportingData.addProperty(reservedProperty);
                sessionReportingData.addProperty(launchPointProperty);
                sessionReportingData.addProperty(durationProperty);
                sessionReportingData.addProperty(resultProperty);

                // Each drive contributes five "d" properties under one running index across
                // drives. Drive 0 uses 0 to 4 and drive 1 uses 5 to 9.
                int driveDataIndex = 0;
                for (int drive = 0; drive < testDiag.TotalPhysicalDrives; drive++)
                {
                    for (uint item = 0; item < 5; item++)
                    {
                        _Property driveData = new _Property();
                        driveData.Type = "d";
                        driveData.Index = driveDataIndex;

                        // Items 0 to 2 are decimal while below 1,000,000 and hex otherwise; items
                        // 3 and 4 are always hex. For example, 255 as item 1 gives "255" but as
                        // item 3 gives "ff", and 1,000,000 as item 0 gives "f4240".
                        if (item <= 2 && testDiag.PhysicalDrives[drive].Report_Property_d[item] < 1000000)
                            driveData.Value = testDiag.PhysicalDrives[drive].Report_Property_d[item].ToString("d");
                        else
                            driveData.Value = testDiag.PhysicalDrives[drive].Report_Property_d[item].ToString("x");

                        sessionReportingData.addProperty(driveData);
                        driveDataIndex++;
                    }
                }

                // Four "p" slots with indexes 1 to 4 start as "no drive" and take the model of
                // each drive present. With fewer than four drives, the remaining slots stay "no
                // drive".
                _Property[] driveModels = new _Property[4];
                for (int slot = 0; slot < 4; slot++)
                {
                    driveModels[slot].Type = "p";
                    driveModels[slot].Index = slot + 1;
                    driveModels[slot].Value = "no drive";
                }

                int testedDrivesMask = 0;
                int errorIndex = 0;
                for (int drive = 0; drive < testDiag.TotalPhysicalDrives; drive++)
                {
                    driveModels[drive].Value = testDiag.PhysicalDrives[drive].Model;

                    if (testDiag.PhysicalDrives[drive].bTestEnable)
                    {
                        // Each test-enabled drive sets its own bit. With drives 0 and 2 enabled
                        // the mask is 1 + 4 = 5, sent as hex "5".
                        testedDrivesMask += 1 << drive;

                        // Only enabled drives with a failure code other than NO_WAR_FAILURE add an
                        // "e" property. Error indexes therefore count from 0 over failing drives,
                        // not over drive positions.
                        if (testDiag.PhysicalDrives[drive].WarFailureCode != csHddDiags.NO_WAR_FAILURE)
                        {
                            _Property errorProperty = new _Property();
                            errorProperty.Type = "e";
                            errorProperty.Index = errorIndex;
                            errorProperty.Value = testDiag.PhysicalDrives[drive].WarFailureCode.ToString("x");
                            sessionReportingData.addProperty(errorProperty);
                            errorIndex++;
                        }
                    }
                }

                _Property testedDrivesProperty = new _Property();
                testedDrivesProperty.Type = "p";
                testedDrivesProperty.Index = 0;
                testedDrivesProperty.Value = testedDrivesMask.ToString("x");
                // The mask goes in before the four model slots, so the "p" properties are added in
                // index order 0 to 4.
                sessionReportingData.addProperty(testedDrivesProperty);

                for (int slot = 0; slot < 4; slot++)
                {
                    sessionReportingData.addProperty(driveModels[slot]);
                }

                sessionReporting.sendReport(sessionReportingData, 0);
            }
            catch (Exception)
            {
            }

            // Returned even after an exception above has been swallowed by the empty catch;
            // HandleAppExit ignores this value.
            return sessionReporting.getSendError();
        }

        internal string getScriptsDir()
        {
            // Builds the path from the windir environment variable and ends it with a backslash,
            // so a file name can be appended directly.
            return Environment.GetEnvironmentVariable("windir") + "\\help\\oem\\scripts\\";
        }

        internal string getAppPath()
        {
            // Gives the directory holding the running assembly, which is not the current working
            // directory that debugLog writes to.
            return Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location);
        }
    }
}
