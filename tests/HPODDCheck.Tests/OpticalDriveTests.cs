using System;
using System.Diagnostics;
using System.IO;
using OpticalDriveCheck.Model;
using Xunit;

namespace SupportSuite.Tests
{
    public class OpticalDriveTests
    {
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

        [Fact]
        public void WindowsTroubleshooterStartsInTheSystemFolder()
        {
            // msdt.exe is the suite's logging stand-in on PATH. Mono turns a working folder's backslashes into
            // slashes but for a last one, a plain name character here: the system folder is "<run>/w/system32\".
            string run = Path.Combine(Path.GetTempPath(), "odd-run-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(run + "/w/system32\\");
            Directory.CreateDirectory(run + "/bin");
            string repo = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(repo, "SupportSuite.slnx")))
                repo = Path.GetDirectoryName(repo);
            Process.Start("ln", "-s " + repo + "/stubs/programs/stand-in.sh " + run + "/bin/msdt.exe").WaitForExit();
            Environment.SetEnvironmentVariable("PATH", run + "/bin:" + Environment.GetEnvironmentVariable("PATH"));
            Environment.SetEnvironmentVariable("systemroot", run + "/w");
            Environment.SetEnvironmentVariable("IXVEVO_STUB_LOG", run + "/stand-ins.log");
            new csODDDiags().RunWindowsODDTroubleshooter();
            string log = File.Exists(run + "/stand-ins.log") ? File.ReadAllText(run + "/stand-ins.log") : "";
            Directory.Delete(run, true);
            Assert.Equal("msdt.exe -id WindowsMediaPlayerDVDDiagnostic\n", log);
        }

        [Fact]
        public void ExitReportSendsTheResultInTheSuitesFields()
        {
            // The report's paths are joined with backslashes, which are plain name characters here: ProgramData is
            // "<data>/p", so the opt-in file and the report are files of <data>.
            string data = Path.Combine(Path.GetTempPath(), "odd-data-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(data);
            Environment.SetEnvironmentVariable("ProgramData", data + "/p");
            File.WriteAllText(data + "/p\\MellaDor\\HP Ceement\\CIP.ini", "1");
            new csSettings().sendReportData("BranoFen", "202");
            string report = File.ReadAllText(data + "/p\\MellaDor\\IXVEVO Support Framework\\Reports\\UsageReport.log");
            Directory.Delete(data, true);
            Assert.Contains("\ta0=BranoFen\t", report);
            Assert.Contains("\ta2=0\t", report);
            Assert.Contains("\ta5=202", report);
        }
    }
}
