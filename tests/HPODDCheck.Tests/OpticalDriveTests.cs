using System;
using System.ComponentModel;
using System.IO;
using OpticalDriveCheck.Model;
using Xunit;

namespace SupportSuite.Tests
{
    public class OpticalDriveTests
    {
        /// <summary>Runs the drive test as the Testing page does, on drive D: holding a data disc ("read") or with the
        /// erase confirmed ("erase"), and prints each subtest that ran as "index:code:reportable:timeout"; or sends the
        /// exit report ("report code"). The tests start this under Mono in an installed run's environment.</summary>
        static void Main(string[] args)
        {
            if (args[0] == "report")
            {
                new csSettings().sendReportData("BranoFen", args[1]);
                return;
            }
            csODDDiags diags = new csODDDiags();
            csODDDiags.ODD_DIAGS_DIR = "/MellaDor/IXVEVO Support Framework/Resources/HPODDCheck/BranoFen";
            diags.WORKING_DIR = Environment.GetEnvironmentVariable("ProgramData") + @"\MellaDor\HP Support Framework\RESOURCES\TEMP\BranoFen";
            diags.SubtestTimeOutSeconds[4] = 1;    // the random read times out after 2 s
            diags.ODDDrivesTest[0] = new csODDDiags.ODDInfo { DriveLetter = "D:", isMediaLoaded = true, isMediaWriteSupported = true,
                                                             LastAccessibleSectorAdd = 200000, bPreEraseDone = args[0] == "erase" };
            diags.DriveSelected = 0;
            diags.bgRunTest = new BackgroundWorker { WorkerReportsProgress = true };
            diags.bgRunDiags_DoWork(diags.bgRunTest, new DoWorkEventArgs(0u));
            for (int i = 2; i <= 7; i++)
            {
                csODDDiags.SubtestsStruct s = diags.ODDDrivesTest[0].Subtests[i];
                if (diags.SubtestEnable[i])
                    Console.Write(i + ":" + s.ErrorCode.ToString("X") + ":" + s.bReportableError + ":" + s.bTimeout + " ");
            }
            Console.Write(diags.ODDDrivesTest[0].TestState);
        }

        static string[] ToolCalls(Sandbox run)
        {
            return Array.FindAll(run.StandInLog.Split('\n'), line => line.StartsWith("odd-diags.exe"));
        }

        static string RunTest(Sandbox run, string choice, string driveFaults)
        {
            File.WriteAllText(run.Root + "/odd-faults.txt", driveFaults);
            run.Environment["IXVEVO_ODD_DIAGS"] = run.Root + "/odd-faults.txt";
            return run.Run(typeof(OpticalDriveTests).Assembly.Location, choice).Output;
        }

        [Fact]
        public void DataDiscPassesTheReadTestsInOrder()
        {
            using (Sandbox run = new Sandbox(true))
            {
                Assert.Equal("2:0:False:False 3:0:False:False 4:0:False:False ODD_PROGRESS_COMPLETE", RunTest(run, "read", ""));
                string[] calls = ToolCalls(run);
                Assert.Equal(3, calls.Length);
                Assert.StartsWith("odd-diags.exe -debug=true -subtest=SequentialReadTest -DeviceID=ODD0 -StartLBA=0 -EndLBA=20479", calls[0]);
                Assert.StartsWith("odd-diags.exe -debug=true -subtest=SequentialReadTest -DeviceID=ODD0 -StartLBA=159488 -EndLBA=160000", calls[1]);
                Assert.StartsWith("odd-diags.exe -debug=true -subtest=RandomReadTest -DeviceID=ODD0 -StartLBA=", calls[2]);
            }
        }

        [Fact]
        public void ReadFailureAndTimeoutGiveTheirCodesAndTheExitReportSendsIt()
        {
            using (Sandbox run = new Sandbox(true))
            {
                // A failed read at the start of the disc skips the read at its end; the hung random read is ended by the
                // timeout, which keeps the kill reportable (the exit report's 202).
                Assert.Equal("2:F1BD1:True:False 3:0:False:False 4:FFFFFFFC:True:True ODD_PROGRESS_COMPLETE",
                             RunTest(run, "read", "SequentialReadTest 990161\nRandomReadTest hang\n"));
                Assert.Equal(2, ToolCalls(run).Length);

                Directory.CreateDirectory(run.Root + "/ProgramData/MellaDor/HP Ceement");
                File.WriteAllText(run.Root + "/ProgramData/MellaDor/HP Ceement/CIP.ini", "1");
                run.Run(typeof(OpticalDriveTests).Assembly.Location, "report 202");
                string report = File.ReadAllText(run.Root + "/ProgramData/MellaDor/IXVEVO Support Framework/Reports/UsageReport.log");
                Assert.Contains("a0=BranoFen", report);
                Assert.Contains("a2=202", report);
            }
        }

        [Fact]
        public void ConfirmedEraseRunsTheWriteTestBetweenTheErases()
        {
            using (Sandbox run = new Sandbox(true))
            {
                // IMAPI2 is Windows COM: here both erases end with the erase exception, which is not reported.
                Assert.Equal("5:0:False:False 6:FFFFFFFB:False:False 7:FFFFFFFB:False:False ODD_PROGRESS_COMPLETE", RunTest(run, "erase", ""));
                Assert.Contains("odd-diags.exe -debug=true -subtest=OpticalWRCTest -DeviceID=ODD0", run.StandInLog);
                Assert.DoesNotContain("ReadTest", run.StandInLog);
            }
        }

        static string Subtests(bool blank, bool writable, bool writeOnce)
        {
            csODDDiags diags = new csODDDiags();
            diags.ODDDrivesTest[0] = new csODDDiags.ODDInfo { isMediaLoaded = true, isMediaBlank = blank, isMediaWriteSupported = writable, isMediaWriteOnce = writeOnce };
            diags.DriveSelected = 0;
            string result = diags.IsTestGoingToRun().ToString();
            diags.TestEnableInit(diags.ODDDrivesTest[0]);
            for (int i = 2; i <= 7; i++)
                result += diags.SubtestEnable[i] ? " " + i : "";
            return result;
        }

        [Fact]
        public void DiscIdentificationPicksTheSubtestsForTheMedia()
        {
            string machine = Path.Combine(Path.GetTempPath(), "odd-machine-" + Guid.NewGuid().ToString("N") + ".xml");
            File.WriteAllText(machine, "<machine><namespace name='root\\cimv2'><object class='Win32_CDROMDrive'><property name='Drive'>D:</property>" +
                                       "<property name='MediaLoaded' type='boolean'>true</property></object></namespace></machine>");
            Environment.SetEnvironmentVariable("IXVEVO_WMI_MACHINE", machine);
            Assert.True(new csODDDiags.ODDInfo { DriveLetter = "D:" }.IsMediaLoaded());
            File.Delete(machine);

            Assert.Equal("True 2 3 4", Subtests(false, true, false));      // data disc: the read tests
            Assert.Equal("True 5 6", Subtests(true, true, false));         // blank rewritable disc: write, then erase
            Assert.Equal("True 5", Subtests(true, true, true));            // blank write-once disc: write only
            Assert.StartsWith("False", Subtests(true, false, false));      // blank disc the drive cannot write: no test
        }
    }
}
