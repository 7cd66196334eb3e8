using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Management;

namespace HardDriveCheck.Model
{
    /// <summary>
    /// The hard-drive diagnostics: finds the physical drives (WMI Win32_DiskDrive) and runs the drive
    /// test tool, &lt;AppPath&gt;\DorroRen\hdd-diags.exe, once for each subtest of a drive. Each run
    /// writes a result XML into WORKING_DIR, which csSettings.loadTestResultsXml reads back: "_3" the
    /// result code (hex), "_80" the device properties (warranty ID first, empty when the drive has no
    /// warranty), "_90" the tool's debug values (hex) for the usage report.
    /// </summary>
    public class csHddDiags
    {
        // The result screen reads subtests 2 to 4; these are the ones run.
        public const int FIRST_SUBTEST = 2;
        public const int MAX_SUBTESTS = 5;
        // Result code of a subtest that could not run on the drive: no drive error.
        public const int SUBTEST_NOT_RUN = 990161;
        public const uint NO_WAR_FAILURE = 65535;

        public class Subtest
        {
            public bool bReportableError;
            public int ErrorCode;
        }

        public class PhysicalDrive
        {
            public uint DriveIndex;
            public string Model;
            public bool bWarrantable;
            public string WarrantyID;
            public bool bDriveError;
            public bool bUnknown;
            public bool bTestEnable;
            public Subtest[] Subtests = new Subtest[MAX_SUBTESTS];
            // Report items 0-2: result codes of subtests 2-4; items 3-4: the tool's debug values.
            public uint[] Report_Property_d = new uint[5];
            public uint WarFailureCode = NO_WAR_FAILURE;

            public PhysicalDrive()
            {
                for (int i = 0; i < MAX_SUBTESTS; i++)
                    Subtests[i] = new Subtest();
            }
        }

        public uint TotalPhysicalDrives;
        public PhysicalDrive[] PhysicalDrives = new PhysicalDrive[0];
        public int GarriraExecutionStatus;
        public bool WRITE_DEBUG_FILES;
        public string WORKING_DIR = Path.Combine(Environment.GetEnvironmentVariable("ProgramData"), "MellaDor", "IXVEVO Support Framework", "Resources", "TEMP", "DorroRen");

        public void FindPhysicalDrives()
        {
            List<PhysicalDrive> drives = new List<PhysicalDrive>();
            foreach (ManagementObject disk in new ManagementObjectSearcher("SELECT * FROM Win32_DiskDrive").Get())
                drives.Add(new PhysicalDrive { DriveIndex = Convert.ToUInt32(disk["Index"]), Model = (string)disk["Model"] });
            drives.Sort((a, b) => a.DriveIndex.CompareTo(b.DriveIndex));
            PhysicalDrives = drives.ToArray();
            TotalPhysicalDrives = (uint)PhysicalDrives.Length;
        }

        /// <summary>
        /// Runs the subtests on one drive and fills its results; a subtest that leaves no readable
        /// result makes the drive's result unknown.
        /// </summary>
        public void TestDrive(uint drive)
        {
            PhysicalDrive hdd = PhysicalDrives[drive];
            csSettings results = new csSettings();
            hdd.bTestEnable = true;
            Directory.CreateDirectory(WORKING_DIR);

            for (int subtest = FIRST_SUBTEST; subtest < MAX_SUBTESTS; subtest++)
            {
                string resultFile = Path.Combine(WORKING_DIR, "HDD" + hdd.DriveIndex + "_" + subtest + ".xml");
                try
                {
                    File.Delete(resultFile);
                    ProcessStartInfo tool = new ProcessStartInfo(Path.Combine(results.getAppPath(), "DorroRen", "hdd-diags.exe"),
                        "-subtest=" + subtest + " -DeviceID=HDD" + hdd.DriveIndex + " -ResultFile=\"" + resultFile + "\"");
                    tool.WorkingDirectory = WORKING_DIR;
                    tool.UseShellExecute = false;
                    tool.CreateNoWindow = true;
                    using (Process p = Process.Start(tool))
                        p.WaitForExit();

                    results.loadTestResultsXml(resultFile);
                    hdd.Subtests[subtest].ErrorCode = results.HpdomResultCode;
                    hdd.Subtests[subtest].bReportableError = results.HpdomResultCode != 0 && results.HpdomResultCode != SUBTEST_NOT_RUN;
                    hdd.Report_Property_d[subtest - FIRST_SUBTEST] = (uint)results.HpdomResultCode;
                    hdd.Report_Property_d[3] = Convert.ToUInt32(results.DebugProperties[0], 16);
                    hdd.Report_Property_d[4] = Convert.ToUInt32(results.DebugProperties[1], 16);
                    hdd.WarrantyID = results.DeviceProperties[0];
                }
                catch (Exception ex)
                {
                    hdd.bUnknown = true;
                    if (WRITE_DEBUG_FILES)
                        debugLog.Message("HDD" + hdd.DriveIndex + " subtest " + subtest + ": " + ex.Message);
                }

                // The first failing subtest gives the drive's failure code.
                if (hdd.Subtests[subtest].bReportableError && !hdd.bDriveError)
                {
                    hdd.bDriveError = true;
                    hdd.WarFailureCode = (uint)hdd.Subtests[subtest].ErrorCode;
                }
                if (WRITE_DEBUG_FILES)
                    debugLog.Message("HDD" + hdd.DriveIndex + " subtest " + subtest + ": " + hdd.Subtests[subtest].ErrorCode.ToString("x"));
            }
            hdd.bWarrantable = !String.IsNullOrEmpty(hdd.WarrantyID);
        }

        public void DeleteTempFiles()
        {
            if (Directory.Exists(WORKING_DIR))
                Directory.Delete(WORKING_DIR, true);
        }
    }
}
