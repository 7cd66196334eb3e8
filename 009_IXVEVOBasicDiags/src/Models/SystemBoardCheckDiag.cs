/*
 * Runs four external board diagnostic tools (CPU, CMOS, fan and timer) and turns their text output
 * into a pass or fail result with a defect code. RunDiagnostic calls RunSystemBoardCheck, which
 * sets resourceName and, in test mode, reads a simulated defect code. It then runs
 * RunSystemBoardTest or, when a simulated code exists, forces a failure. RunSystemBoardTest calls
 * RunSysTest once per tool, and RunSysTest scans each output for failure words; the fan test runs
 * only when ReadXMLCheck finds the machine's WMI system ID in ResourceChecks.xml. On failure, the
 * defect code is cut from the simulated value or from the application log and passed to
 * GetErrorCode and ProcessErrorCode.
 */
using System;
using System.IO;
using System.Xml;
using System.Management;
using System.Diagnostics;
using IXVEVO.SupportFramework.Logging;
using System.Runtime.InteropServices;
using Forms = System.Windows.Forms;
using System.Threading;

namespace IXVEVO.BasicDiags.Models
{
    public class SystemBoardCheckDiag : BasicDiagsModelBase
    {
        /// <summary>
        /// Static, so it is shared by every instance and overwritten with the current path at each
        /// run.
        /// </summary>
        private static string _GARRIRAPath = string.Empty;
        private DebugLogger logger = new DebugLogger();

        private string _touchExe = string.Empty;
        private string _resourceChecksFile = string.Empty;
        /// <summary>
        /// When non-empty, this forces a failed result and replaces log parsing as the source of
        /// the defect code.
        /// </summary>
        private string _testingDefectCode = string.Empty;
        private string diagResult = string.Empty;
        private string _diagResult = string.Empty;

        private string result1 = string.Empty;
        private string result2 = string.Empty;
        private string result3 = string.Empty;
        private string result4 = string.Empty;
        private string result5 = string.Empty;
        private string result6 = string.Empty;
        /// <summary>
        /// Static and re-read at the start of every run, so the last run's setting is the one held.
        /// </summary>
        private static bool TestMode = false;

        [DllImport("Shell32.dll", EntryPoint = "SHHPSystemBoardCheckBin", CharSet = CharSet.Unicode)]
        private static extern UInt32 SHHPSystemBoardCheckBin(IntPtr hwnd, String pszRootPath, UInt32 dwFlags);

        #region Constructor

        public SystemBoardCheckDiag()
        {
        }

        #endregion

        #region public method

        public override void RunDiagnostic()
        {
            RunSystemBoardCheck();
        }

        public override int GetDiagDuration()
        {
            return 85000;
        }

        public void RunSystemBoardCheck()
        {
            // Start logging
            BasicDiagsTestLog.InitialLogFile();
            // The same key selects the simulated defect code and the ResourceChecks.xml entry that
            // ReadXMLCheck is given.
            resourceName = "HPSystemBoardCheck";

            // check for test mode setting
            TestMode = GetTestModeSetting();
            if (TestMode == true)
            {
                Thread.Sleep(8000); // Wait for defect code to be written to file. 
                // Get simulated defect code - if any
                _testingDefectCode = BasicDiagsReporting.GetSimulatedDefectCode(resourceName);
            }

            _GARRIRAPath = BasicDiagsReporting.GetDORDALIOPath();
  
            // No separator is added here, so the base path needs to end in one for the file to
            // resolve.
            _resourceChecksFile = _GARRIRAPath + "Resources\\ResourceChecks.xml";

            // The real tools run only when no simulated code was read; a simulated code skips them
            // and goes straight to the failure path.
            if (_testingDefectCode == string.Empty)
            {
                // Send the command to diag tool here
                TCResults.DiagResultType = RunSystemBoardTest();
            }
            else
            {
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.Failed;
            }

            // Parse the result here to determine pass fail result
            if (TCResults.DiagResultType == BasicDiagsResultsData.ResultType.Successful)
            {
                // Parse success message
                TCResults.DiagResultText1 = "success2";

                // Reached only on success; failures go to the defect code handlers instead.
                UpdateDiagStatus();
            }
            else
            {
                try
                {
                    string diagDefectCode;
                    if (_testingDefectCode != string.Empty)
                    {
                        diagDefectCode = _testingDefectCode;
                    }
                    else
                    {
                        // Parse error message to find defect code
                        StreamReader reader = new StreamReader(BasicDiagsTestLog.appDataFolder + "\\logs\\" + Forms.Application.ProductName + ".LOG");
                        // The whole log text is read. If neither marker below is found, that
                        // entire text is what gets passed on as the defect code.
                        diagDefectCode = reader.ReadToEnd();
                        reader.Close();

                        // The match ignores case through ToLower, but the slice is cut from the
                        // unlowered text, so the code keeps its original case.
                        if (diagDefectCode.ToLower().Contains("reportfailure") == true)
                        {
                            // Takes 20 characters from the start of "reportfailure" (padded when the
                            // log ends sooner) and drops its 13 letters, leaving up to 7 characters
                            // of code, trimmed.
                            diagDefectCode = diagDefectCode.Substring(diagDefectCode.ToLower().IndexOf("reportfailure")).PadRight(20).Substring(13, 7).Trim();
                        }

                        if (diagDefectCode.ToLower().Contains("testfailed") == true)
                        {
                            // This runs on the output of the previous step when both markers are
                            // present. For example, "testfailed 123" (14 characters) is padded to
                            // 17, Substring(10, 7) gives " 123   ", and Trim leaves "123".
                            diagDefectCode = diagDefectCode.Substring(diagDefectCode.ToLower().IndexOf("testfailed")).PadRight(17).Substring(10, 7).Trim();
                        }
                    }

                    GetErrorCode(diagDefectCode);
                    ProcessErrorCode(diagDefectCode);
                }
                catch (Exception e)
                {
                    // A missing or unreadable log file ends up here, so the defect handlers are
                    // skipped and the failure is only logged.
                    WriteLoggerMsg("Error the Process Start call: " + Forms.Application.ProductName + " " + e.Message);
                    IssueGarriraException(e);
                }
            }
        }
        
        public BasicDiagsResultsData.ResultType RunSystemBoardTest()
        {
            BasicDiagsResultsData.ResultType ret;
            try
            {
                string parms = string.Empty; 

                 // Validate the CPU
                parms = "-subtest=SpeedTest -DeviceID=CPU0";
                int testResult1 = 0;
                // The tools run one after another in this order, and each one returns -1 or 0 from
                // its output text.
                testResult1 = RunSysTest("cpu-diags.exe", parms, result1);

                // Validate the RTC cmos
                parms = "-subtest=RandomDataPatternTest -StartAddress=0x10 -LoopCount=1 -EndAddress=0X3F";
                int testResult2 = 0;
                testResult2 = RunSysTest("cmos-diags.exe", parms, result2);

                // Validate the FAN
                int testResult3 = 0;
                bool xmlValid = false;
                // A null node, meaning the checks file could not be loaded, leaves xmlValid false
                // and skips the fan test.
                XmlNode listNode = LoadResourceChecksFile(_resourceChecksFile);
                if (listNode != null)
                {
                    xmlValid = ReadXMLCheck(resourceName, listNode);
                }

                // When the fan test is skipped, testResult3 stays 0, so an unlisted board does not
                // by itself fail the run.
                if (xmlValid)
                {
                    parms = "-subtest=FanSpeedTest -PWMSpeed=true -NormalSpeed=true -MaxSpeed=true -LogFile=\"C:\\ProgramData\\MellaDor\\IXVEVO Support Framework\\Resources\\TEMP\\HPSystemBoardCheck\\Logs\\HPSystemBoardCheck_FAN.LOG\" -File=.\\comm.ini";
                    testResult3 = RunSysTest("mbd-diags.exe", parms, result3);
                }
                else
                {
                    BasicDiagsTestLog.WriteLogMessage("FanSpeedTest skipped due to SSID not supported on XML list!");
                }

                // Validate the RTC Time
                parms = "-subtest=RefreshTimerTest";
                int testResult4 = 0;
                testResult4 = RunSysTest("rtctimer-diags.exe", parms, result4);

                // A single -1 from any tool fails the whole board check; every tool has still run
                // before this point.
                if ((testResult1 == -1) || (testResult2 == -1) || (testResult3 == -1) || (testResult4 == -1))
                {
                    ret = BasicDiagsResultsData.ResultType.Failed;
                }
                else
                {
                    ret = BasicDiagsResultsData.ResultType.Successful;
                }
            }
            catch (Exception e)
            {
                IssueGarriraException(e);
                BasicDiagsTestLog.WriteLogMessage(Forms.Application.ProductName + " - Diag test exception : " + e.Message);
                // Any exception from the tools or the XML step also reports Failed, so the caller
                // then looks for a defect code in the log.
                ret = BasicDiagsResultsData.ResultType.Failed;
            }
            return ret;
        }

        public static int RunSysTest(string testName, string inParams, string output)
        {
            // Assigning to output changes only the local copy, so the caller's result field
            // stays empty. The output is only logged and scanned here.
            output = RunDiagTest(testName, inParams);
            BasicDiagsTestLog.WriteLogMessage(output);

            // Pass or fail depends only on these two words appearing in the text, in any case,
            // which are the same markers RunSystemBoardCheck cuts the defect code from.
            if (output.ToLower().Contains("testfailed") || output.ToLower().Contains("reportfailure"))
            {
                return -1;
            }
            else
            {
                return 0;
            }
        }

        public static int HPSystemBoardCheck()
        {
            UInt32 nFlag = 7;
            try
            {
                UInt32 testResult = SHHPSystemBoardCheckBin(IntPtr.Zero, null, nFlag);
                // E_UNEXPECTED is reported as 0. Every other value is cast to int, so results at
                // or above 0x80000000 turn negative, for example 0x80004005 becomes -2147467259.
                if (0x8000FFFF == testResult)// E_UNEXPECTED 
                {
                    return 0;
                }
                else
                {
                    return (int)testResult;
                }
            }
            catch (Exception)
            {
                // Interop failures such as DllNotFoundException or EntryPointNotFoundException
                // land here and give -1.
                return -1;
            }
        }

        /// <summary>
        /// Check if local system has SSiD/Model ID Number in the motherboard list
        /// </summary>
        /// <param name="CheckName"></param>
        /// <param name="CheckNameNode"></param>
        /// <returns></returns>
        public static bool ReadXMLCheck(string CheckName, XmlNode CheckNameNode)
        {
            bool result = false;
            
            try
            {                
                // If MotherboardTypes or ConditionType is missing, the NullReferenceException is
                // caught below and the check returns false.
                XmlNode motherBoardNode = CheckNameNode.SelectSingleNode("MotherboardTypes");
                string StringOperationType = motherBoardNode.SelectSingleNode("ConditionType").InnerText;

                // Only the "SysIDCheck" condition type is handled; any other value leaves the
                // result false.
                if (StringOperationType == "SysIDCheck")
                {
                    XmlNode SysIDClassPath = motherBoardNode.SelectSingleNode("WMIClass");
                    XmlNode SysIDfield = motherBoardNode.SelectSingleNode("WMIField");
                    // Check for SSID if defined
                    if ((SysIDClassPath != null) && (SysIDfield != null))
                    {
                        string ssidNameSpace = SysIDClassPath.InnerText;
                        string ssidWmiFieldName = SysIDfield.InnerText;
                        string ssidValue = string.Empty;

                        // The WMI class name is taken directly from the XML text, and the field
                        // read from each instance is also named by the XML.
                        ObjectQuery searchQuery = new ObjectQuery("SELECT * FROM " + ssidNameSpace);
                        ManagementObjectSearcher fieldSearch = new ManagementObjectSearcher(searchQuery);
                        ManagementObjectCollection queryCollection = fieldSearch.Get();

                        foreach (ManagementObject m in queryCollection)
                        {
                            // A null field value makes ToString throw, and the catch below turns
                            // that into false.
                            ssidValue = ((m[ssidWmiFieldName]).ToString());
                            BasicDiagsTestLog.WriteLogMessage("FanSpeedTest --- Local motherBoard SSID = " + ssidValue);
                            if ((ssidValue != string.Empty) && (ssidValue != null))
                            {
                                // The comparison is exact and case-sensitive against every
                                // ConditionValue/Value, and it stops at the first match.
                                foreach (XmlNode ssidConditionNode in motherBoardNode.SelectNodes("ConditionValues/ConditionValue"))
                                {
                                    // Get the next Condition Value
                                    string motherboardSSID = ssidConditionNode.SelectSingleNode("Value").InnerText;
                                    if (ssidValue == motherboardSSID)
                                    {
                                        result = true;
                                        break;
                                    }
                                }
                            }
                            // The loop exits after the first WMI instance, so only that instance's
                            // value is compared.
                            break;
                        }
                    }
                }

            }
            catch 
            {
                // Any error reads as "board not listed", which skips the fan test rather than
                // failing the run.
                result = false;
            }
            return result;
        }

        public override void IssueGarriraException(Exception exMsg)
        {
            // The exception object is created but not thrown, so any effect comes from its
            // constructor.
            new GARRIRAException(GARRIRAException.SeverityLevel.Critical, GARRIRAException.ExceptionType.General, exMsg);
        }

        public override void WriteLoggerMsg(string exMsg)
        {
            // The product name is added after the "Error at:" prefix so that entries can be traced
            // to this diagnostic in the shared debug log.
            logger.LogMessage("Error at: " + Forms.Application.ProductName + " " + exMsg);
        }

        public override string GetShortDiagCode()
        {
            return "SYSBC";
        }
        #endregion
    }
}
