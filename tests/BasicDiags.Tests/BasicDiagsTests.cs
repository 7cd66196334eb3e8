using System;
using System.IO;
using IXVEVO.BasicDiags.Models;
using IXVEVO.SupportFramework.Logging;
using Xunit;

namespace SupportSuite.Tests
{
    public class BasicDiagsTests
    {
        /// <summary>Runs a check as BasicDiagsWindow does and prints its TCResults: the tests start this under Mono in a
        /// run's environment ("HPSystemBoardCheck" or "HPTVTunerCheck").</summary>
        static void Main(string[] args)
        {
            BasicDiagsModelBase diag = args[0] == "HPSystemBoardCheck" ? (BasicDiagsModelBase)new SystemBoardCheckDiag() : new TvTunerCheckDiag();
            diag.RunDiagnostic();
            Console.Write(diag.TCResults.DiagResultType + " " + diag.TCResults.DiagResultText1);
        }

        static string RunCheck(Sandbox run, string check, string toolResults)
        {
            File.WriteAllText(run.Root + "/diag-results.txt", toolResults);
            run.Environment["IXVEVO_DIAG_RESULTS"] = run.Root + "/diag-results.txt";
            return run.Run(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BasicDiags.Tests.exe"), check).Output;
        }

        [Fact]
        public void SystemBoardCheckPassesWithTheFanTestOnAListedBoard()
        {
            using (Sandbox run = new Sandbox(true))
            {
                Assert.Equal("Successful success2", RunCheck(run, "HPSystemBoardCheck", ""));
                Assert.Contains("cpu-diags.exe -subtest=SpeedTest -DeviceID=CPU0", run.StandInLog);
                Assert.Contains("mbd-diags.exe -subtest=FanSpeedTest", run.StandInLog);
                Assert.Contains("rtctimer-diags.exe -subtest=RefreshTimerTest", run.StandInLog);
            }
        }

        [Fact]
        public void SystemBoardCheckFailsWithTheDefectCodeFromTheLogAndSkipsTheFanTestOnAnotherBoard()
        {
            using (Sandbox run = new Sandbox(true))
            {
                File.WriteAllText(run.Root + "/machine.xml", "<machine><namespace name=\"root\\cimv2\"><object class=\"Win32_BaseBoard\"><property name=\"Product\">80FC</property></object></namespace></machine>");
                run.Environment["IXVEVO_WMI_MACHINE"] = run.Root + "/machine.xml";
                Assert.Equal("Failed 3C1F07", RunCheck(run, "HPSystemBoardCheck", "cmos-diags ReportFailure 3C1F07\n"));
                Assert.DoesNotContain("mbd-diags", run.StandInLog);
                Assert.Equal("Failed 2E0C01", RunCheck(run, "HPSystemBoardCheck", "rtctimer-diags TestFailed 2E0C01\n"));
                // A short code at the very end of the log.
                Assert.Equal("Failed 7F", RunCheck(run, "HPSystemBoardCheck", "rtctimer-diags ReportFailure 7F\n"));
            }
        }

        [Fact]
        public void TvTunerCheckPassesOrFailsWithTheErrorCodeOfTheStatusValue()
        {
            using (Sandbox run = new Sandbox(true))
            {
                Assert.Equal("Passed HPTVTCk_Success2", RunCheck(run, "HPTVTunerCheck", ""));
                Assert.Equal("Failed AverMedia0x00000010", RunCheck(run, "HPTVTunerCheck", "AVerTVDiag Diagnostic failed\nAVerTVDiag status=10\n"));
            }
        }
    }
}
