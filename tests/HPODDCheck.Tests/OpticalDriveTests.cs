using System;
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
    }
}
