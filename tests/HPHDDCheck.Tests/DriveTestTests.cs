using System;
using System.IO;
using HardDriveCheck.Model;
using Xunit;

namespace SupportSuite.Tests
{
    /// <summary>
    /// The drive test (005-2) as the Testing page runs it: csHddDiags finds the drives of a WMI machine file, runs the
    /// drive test tool's stand-in on each and reads its result XMLs back through csSettings.loadTestResultsXml.
    /// </summary>
    public class DriveTestTests : IDisposable
    {
        readonly string root = Path.Combine(Path.GetTempPath(), "hdd-" + Guid.NewGuid().ToString("N"));

        csHddDiags Check(string outcomes, params string[] models)
        {
            string drives = "";
            for (int i = 0; i < models.Length; i++)
                drives += "<object class='Win32_DiskDrive'><property name='Index' type='uint32'>" + i + "</property><property name='Model'>" + models[i] + "</property></object>";
            Directory.CreateDirectory(root);
            File.WriteAllText(root + "/machine.xml", "<machine><namespace name='root\\cimv2'>" + drives + "</namespace></machine>");
            Environment.SetEnvironmentVariable("IXVEVO_WMI_MACHINE", root + "/machine.xml");
            Environment.SetEnvironmentVariable("ProgramData", root);
            Environment.SetEnvironmentVariable("IXVEVO_HDD_DIAGS", outcomes);

            csHddDiags diags = new csHddDiags();
            diags.FindPhysicalDrives();
            for (uint drive = 0; drive < diags.TotalPhysicalDrives; drive++)
                diags.TestDrive(drive);
            return diags;
        }

        public void Dispose()
        {
            Directory.Delete(root, true);
        }

        [Fact]
        public void PassingDriveIsOkAndTheExitDeletesTheResults()
        {
            csHddDiags diags = Check("HDD0=0,WX41A8B2", "Nordal N500 NVMe 512GB");
            csHddDiags.PhysicalDrive drive = diags.PhysicalDrives[0];

            Assert.Equal(1u, diags.TotalPhysicalDrives);
            Assert.Equal("Nordal N500 NVMe 512GB", drive.Model);
            Assert.True(drive.bTestEnable && drive.bWarrantable);
            Assert.Equal("WX41A8B2", drive.WarrantyID);
            Assert.False(drive.bDriveError || drive.bUnknown || drive.Subtests[2].bReportableError || drive.Subtests[4].bReportableError);
            Assert.Equal(65535u, drive.WarFailureCode);
            Assert.True(File.Exists(diags.WORKING_DIR + "/HDD0_4.xml"));

            diags.DeleteTempFiles();
            Assert.False(Directory.Exists(diags.WORKING_DIR));
        }

        [Fact]
        public void FailingDriveGivesItsErrorCodeAndReportValues()
        {
            csHddDiags.PhysicalDrive drive = Check("HDD0=1C,WX41A8B2", "Nordal N500 NVMe 512GB").PhysicalDrives[0];

            Assert.True(drive.bDriveError && drive.Subtests[3].bReportableError);
            Assert.Equal(0x1C, drive.Subtests[2].ErrorCode);
            Assert.Equal(0x1Cu, drive.WarFailureCode);
            Assert.Equal(new uint[] { 0x1C, 0x1C, 0x1C, 4, 0 }, drive.Report_Property_d);
        }

        [Fact]
        public void TwoDrivesGetTheirOwnResults()
        {
            csHddDiags diags = Check("HDD0=F1BD1 HDD1=none", "Nordal N500 NVMe 512GB", "Portable USB Disk");
            csHddDiags.PhysicalDrive first = diags.PhysicalDrives[0], second = diags.PhysicalDrives[1];

            // 990161: the subtest could not run, which is no drive error; no result file: unknown.
            Assert.Equal(2u, diags.TotalPhysicalDrives);
            Assert.Equal(990161, first.Subtests[2].ErrorCode);
            Assert.False(first.bDriveError || first.bWarrantable || first.bUnknown);
            Assert.Equal(65535u, first.WarFailureCode);
            Assert.Equal("Portable USB Disk", second.Model);
            Assert.True(second.bUnknown && second.bTestEnable);
            Assert.False(second.bDriveError);
        }

        [Fact]
        public void CheckAgainDoesNotReuseTheLastRunsResult()
        {
            csHddDiags diags = Check("HDD0=1C", "Nordal N500 NVMe 512GB");
            Environment.SetEnvironmentVariable("IXVEVO_HDD_DIAGS", "HDD0=none");
            diags.FindPhysicalDrives();
            diags.TestDrive(0);

            Assert.True(diags.PhysicalDrives[0].bUnknown);
            Assert.False(diags.PhysicalDrives[0].bDriveError);
        }
    }
}
