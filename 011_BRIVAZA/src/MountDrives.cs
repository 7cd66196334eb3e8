/*
 * Reads, writes and deletes one date file on a volume that carries a given label but has no drive
 * letter. The constructor finds that volume through WMI and keeps it. Each file operation attaches
 * the volume to a folder under the system drive, works on the file, and in a finally block
 * detaches it and deletes the folder whenever mounting succeeded. When no volume matched, mounting
 * returns false, so the operations touch nothing and ReadFile returns "".
 */
using System;
using System.Text;
using System.Management;
using System.IO;
using System.Runtime.InteropServices;

namespace BRIVAZA
{
    class MountDrives
    {
        /// <summary>
        /// Win32 expects the mount folder path to end in a backslash and the volume name in the
        /// \\?\Volume{...}\ form that Win32_Volume reports as DeviceID.
        /// </summary>
        [DllImport("kernel32.dll", SetLastError = true)]
        internal static extern bool SetVolumeMountPoint(string lpszVolumeMountPoint, string lpszVolumeName);

        [DllImport("kernel32.dll", SetLastError = true)]
        internal static extern bool DeleteVolumeMountPoint(string lpszVolumeMountPoint);

        [DllImport("kernel32.dll", SetLastError = true)]
        internal static extern string GetLastError();

        private ManagementObject RecVol;

        private string RECVOLPATH = "";

        public MountDrives(String mountFolder)
        {
            // Relative path such as "\RECOVERY_mountBRIVAZA\". The system drive is put in front of
            // it at each use.
            this.RECVOLPATH = "\\" + mountFolder + "_mountBRIVAZA\\";
            // Create a ManagementObjectSearcher to query for all volumes
            ManagementObjectSearcher vols = new ManagementObjectSearcher("Select * from Win32_Volume");
            ManagementObjectCollection volumes = vols.Get();


            foreach (ManagementObject volume in volumes)
            {
                PropertyDataCollection props = volume.Properties;
                string label = props["Label"].Value == null ? null : props["Label"].Value.ToString();
                string driveLetter = props["DriveLetter"].Value == null ? null : props["DriveLetter"].Value.ToString();

                // Only volumes without a drive letter are considered; if several share the label,
                // the last one enumerated is kept.
                if (driveLetter == null && label != null && label.Equals(mountFolder, StringComparison.CurrentCultureIgnoreCase))
                {
                    this.RecVol = volume;
                }
            }
        }

        public void WriteFile(String date)
        {
            string WSdrive = this.RECVOLPATH;
            string systemDrive = Environment.GetEnvironmentVariable("SystemDrive");
            string ws_mount = systemDrive + WSdrive;

            StreamWriter WarrantyFile = null;
            bool mounted = false;

            try
            {
                // The file's content is replaced with the given text as is; if the volume is
                // missing or mounting fails, nothing is written and no error is raised.
                mounted = this.MountRecoveryVolume(ws_mount);
                if (mounted)
                {
                    WarrantyFile = new StreamWriter(ws_mount + "HP_WSD.dat");
                    WarrantyFile.Write(date);
                    WarrantyFile.Close();
                }
            }
            finally
            {
                if (WarrantyFile != null)
                {
                    WarrantyFile.Close();
                }
                if (mounted)
                {
                    UnmountRecoveryVolume(ws_mount);
                }
            }
        }

        public String ReadFile()
        {
            StreamReader WarrantyFile = null;
            string WSdrive = this.RECVOLPATH;
            string systemDrive = Environment.GetEnvironmentVariable("SystemDrive");
            string ws_mount = systemDrive + WSdrive;

            bool mounted = false;

            try
            {
                mounted = this.MountRecoveryVolume(ws_mount);
                // Returns "" when mounting fails or the file is absent. The return inside try
                // still runs the finally block, so the volume is unmounted before the caller gets
                // the text.
                if (mounted && File.Exists(ws_mount + "HP_WSD.dat"))
                {
                    string s;
                    WarrantyFile = new StreamReader(ws_mount + "HP_WSD.dat", Encoding.Default);
                    s = WarrantyFile.ReadToEnd();
                    WarrantyFile.Close();
                    return s;
                }
                else
                {
                    return "";
                }
            }
            finally
            {
                if (WarrantyFile != null)
                {
                    WarrantyFile.Close();
                }
                if (mounted)
                {
                    this.UnmountRecoveryVolume(ws_mount);
                }
            }
        }

        public String DeleteFile()
        {
            string WSdrive = this.RECVOLPATH;
            string systemDrive = Environment.GetEnvironmentVariable("SystemDrive");
            string ws_mount = systemDrive + WSdrive;

            bool mounted = false;
            try
            {
                mounted = this.MountRecoveryVolume(ws_mount);
                if (mounted)
                {
                    // File.Delete does not throw for a missing file, and the method always returns
                    // "".
                    File.Delete(ws_mount + "HP_WSD.dat");
                }
            }
            finally
            {
                if (mounted)
                {
                    UnmountRecoveryVolume(ws_mount);
                }
            }
            return "";
        }

        private bool MountRecoveryVolume(string mountPoint)
        {
            // With no matching volume, no folder is created and false is returned, so the callers
            // skip both file access and unmounting.
            if (this.RecVol == null) return false;

            // The folder must exist before the volume can be attached to it; CreateDirectory does
            // nothing if it is already there.
            Directory.CreateDirectory(mountPoint);
            string tmp = mountPoint.EndsWith("\\") ? mountPoint : mountPoint + "\\";
            string strDevId = this.RecVol.Properties["DeviceID"].Value.ToString();
            return SetVolumeMountPoint(tmp, strDevId);
        }

        private bool UnmountRecoveryVolume(string mountPoint)
        {
            string tmp = mountPoint.EndsWith("\\") ? mountPoint : mountPoint + "\\";
            bool result = DeleteVolumeMountPoint(tmp);
            // Runs after detaching so the folder is empty; Directory.Delete throws if anything is
            // still inside it.
            Directory.Delete(mountPoint);
            return result;
        }
    }
}
