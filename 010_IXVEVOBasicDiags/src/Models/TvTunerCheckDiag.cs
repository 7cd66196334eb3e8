/*
 * Runs a TV tuner diagnostic and records the outcome in TCResults. RunDiagnostic calls
 * RunTvTunerCheck. In test mode that method waits and fetches a simulated defect code; otherwise
 * it runs AVerTVDiag.exe through RunDiagTest. On a pass it sets the success text and calls
 * UpdateDiagStatus. On a failure it takes an AverMedia error code from the simulated code or from
 * a current-user registry value, then passes it to GetErrorCode and ProcessErrorCode, logging and
 * wrapping any exception thrown along the way.
 */
using System;
using Microsoft.Win32;
using System.Diagnostics;
using System.Runtime.InteropServices;


using IXVEVO.SupportFramework.Logging;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.Utilities;


namespace IXVEVO.BasicDiags.Models
{
    public class TvTunerCheckDiag : BasicDiagsModelBase
    {
        #region Members
        private DebugLogger logger = new DebugLogger();

        private static bool _isCancelling = false;
        private string _GARRIRAPath = string.Empty;
        private string _touchExe = string.Empty;
        private string _resourceChecksFile = string.Empty;
        private static string _diagResult = string.Empty;
        private string _testingDefectCode = string.Empty;
        private string arguments = string.Empty;
        private string diagResults1 = string.Empty;

        /// <summary>
        /// Static, so every instance shares it; RunTvTunerCheck overwrites it on each run from
        /// GetTestModeSetting.
        /// </summary>
        private static bool TestMode = false;

        #endregion  

        #region Members


        /// <summary>
        /// Native Shell32 entry point with Unicode string marshalling, called by HPTVTunerCheck.
        /// </summary>
        [System.Runtime.InteropServices.DllImport("Shell32.dll", CharSet = System.Runtime.InteropServices.CharSet.Unicode)]
        static extern uint SHHPTVTunerCheckBin(IntPtr hwnd, string pszRootPath, uint dwFlags);

        #endregion

        #region Constructor
        public TvTunerCheckDiag() 
        {

        }

        #endregion

        #region BasicDiagsModelBase Virtual Methods
        public override void RunDiagnostic()
        {
            RunTvTunerCheck();
        }

        /// <summary>
        /// Fixed figure of 5000, the same number the test-mode path sleeps in milliseconds.
        /// </summary>
        public override int GetDiagDuration()
        {
            return 5000;
        }

        #endregion

        #region Methods
        public void RunTvTunerCheck()
        {
            // Must be set before GetSimulatedDefectCode, which receives it as the resource to
            // simulate.
            resourceName = "HPTVTunerCheck";
            TestMode = GetTestModeSetting();
            if (TestMode)
            {
                // Blocks the calling thread for five seconds to imitate the real test's run time.
                System.Threading.Thread.Sleep(5000);
                _testingDefectCode = BasicDiagsReporting.GetSimulatedDefectCode(resourceName); 
            }

            _GARRIRAPath = BasicDiagsReporting.GetDORDALIOPath();

            // An empty code runs the real executable; a non-empty simulated code skips it and
            // forces Failed.
            if (_testingDefectCode == String.Empty) 
            {
                arguments = "";
                diagResults1 = "";

                TCResults.DiagResultType = RunTVTunerTest("AVerTVDiag.exe", arguments, diagResults1);
            }
            else
            {
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.Failed;
            }

            if (TCResults.DiagResultType == BasicDiagsResultsData.ResultType.Passed)
            {
                TCResults.DiagResultText1 = "HPTVTCk_Success2";
                UpdateDiagStatus();
            }
            else
            {
                // Any result other than Passed is normalised to Failed here.
                TCResults.DiagResultType = BasicDiagsResultsData.ResultType.Failed;

                try
                {
                    string errorCode = string.Empty;
                    string status = string.Empty;

                    // A simulated code takes precedence, so the registry is read only on real
                    // failures.
                    if (_testingDefectCode != String.Empty)
                    { errorCode = _testingDefectCode; }
                    else
                    {
                        // Opens "Software\<translated company name>\Diagnostic"; a missing key
                        // yields null and an empty error code.
                        RegistryKey key1 = Registry.CurrentUser.OpenSubKey(
                            "Software\\" + Translations.Instance.GetTranslationFromKey("HPTVTCk_Company") + "\\Diagnostic");

                        if (key1 == null)
                        {
                            errorCode = String.Empty;
                        }
                        else
                        {
                            // GetValue returns null when "status" is absent, so ToString throws
                            // and the catch below handles it.
                            status = key1.GetValue("status").ToString().Trim();

                            // Matches text exactly, for example "10" becomes AverMedia0x00000010;
                            // any other text, such as "3" or "", gives an empty code.
                            switch (status)
                            {
                                case "1":
                                    errorCode = "AverMedia0x00000001";
                                    break;
                                case "2":
                                    errorCode = "AverMedia0x00000002";
                                    break;
                                case "4":
                                    errorCode = "AverMedia0x00000004";
                                    break;
                                case "8":
                                    errorCode = "AverMedia0x00000008";
                                    break;
                                case "10":
                                    errorCode = "AverMedia0x00000010";
                                    break;
                                case "20":
                                    errorCode = "AverMedia0x00000020";
                                    break;
                                case "40":
                                    errorCode = "AverMedia0x00000040";
                                    break;
                                case "80":
                                    errorCode = "AverMedia0x00000080";
                                    break;
                                case "100":
                                    errorCode = "AverMedia0x00000100";
                                    break;
                                case "200":
                                    errorCode = "AverMedia0x00000200";
                                    break;
                                case "400":
                                    errorCode = "AverMedia0x00000400";
                                    break;
                                case "800":
                                    errorCode = "AverMedia0x00000800";
                                    break;
                                default:
                                    errorCode = String.Empty;
                                    break;
                            }   //end switch
                        }   //end if/else
                    }

                    // Both receive the same code in this order, even when it is empty.
                    GetErrorCode(errorCode);
                    ProcessErrorCode(errorCode);

                }   //end try
                catch (Exception ex)
                {
                    WriteLoggerMsg("Error the Process Start call: " + System.Windows.Forms.Application.ProductName + " " + ex.Message);
                    IssueGarriraException(ex);
                }   //end catch

            }   //end if/else
        }   //end TvTunerCheck

        /// <summary>
        /// Runs the named test and logs its output; the result is Failed only if the lower-cased
        /// output contains "fail". For example, "Tuner FAILED" gives Failed, while empty output
        /// gives Passed. Assigning output changes only this by-value parameter, not the caller's
        /// string.
        /// </summary>
        public static BasicDiagsResultsData.ResultType RunTVTunerTest(string testName, string inParams, string output)
        {
            output = RunDiagTest(testName, inParams);
            BasicDiagsTestLog.WriteLogMessage(output);

            if (output.ToLower().Contains("fail"))
            { return BasicDiagsResultsData.ResultType.Failed; }

            return BasicDiagsResultsData.ResultType.Passed;
        }

        /// <summary>
        /// Calls the native check with flags 7. The result 0x8000FFFF becomes 0, and any other
        /// value is cast to int, so values above int.MaxValue turn negative in the default
        /// unchecked context. Any exception, such as a missing entry point, returns -1.
        /// </summary>
        public static Int32 HPTVTunerCheck()
        {
            uint wHPTVTunerCheck = 7;

            try
            {
                uint HPTVTunerCheckResult = SHHPTVTunerCheckBin(IntPtr.Zero, null, wHPTVTunerCheck);

                if (HPTVTunerCheckResult == 0x8000FFFF)
                    return 0;
                else
                    return (int)HPTVTunerCheckResult;
            }
            catch (Exception)
            {
                return -1;
            }
        }

        #endregion

        #region Exceptions & Logger
        /// <summary>
        /// Constructs the exception without throwing it, so any effect comes from the
        /// GARRIRAException constructor itself.
        /// </summary>
        public override void IssueGarriraException(Exception exMsg)
        {
            new GARRIRAException(GARRIRAException.SeverityLevel.Medium, GARRIRAException.ExceptionType.General, exMsg);
        }

        /// <summary>
        /// Prefixes each message with "Error at:" and the product name before passing it to the
        /// debug logger.
        /// </summary>
        public override void WriteLoggerMsg(string exMsg)
        {
            logger.LogMessage("Error at: " + System.Windows.Forms.Application.ProductName + " " + exMsg);
        }

        #endregion

        /// <summary>
        /// Short identifier "TVTCk" for this diagnostic.
        /// </summary>
        public override string GetShortDiagCode()
        {
            return "TVTCk";
        }


    }   //end TvTunerCheckDiag Class
}   //end IXVEVO.BasicDiags.Models
