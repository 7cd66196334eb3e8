/*
 * Runs an optical-drive check. FindDrives lists up to four recorders through IMAPI2, and the
 * ODDInfo methods probe each drive's media through IMAPI2, WMI and DriveInfo. bgRunDiags_DoWork
 * runs on a BackgroundWorker and picks subtests by media type, then runs each one either as an
 * odd-diags.exe child process or as an IMAPI2 erase. Output from each subtest becomes
 * ReportProgress calls, and bgRunDiags_ProgressChanged turns those into remaining time and
 * percent. The ODDDrivesTest array, the DriveSelected index and the SubtestEnable flags are shared
 * state. Static helpers save, change and restore the per-user Autoplay registry value.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Threading;
using System.Windows;
using System.Windows.Controls;
using IMAPI2.Interop;
using IXVEVO.SupportFramework.Logging;
using System.Management;
using System.Xml.Serialization;
using IXVEVO.SupportFramework.Common;
using System.Xml.Linq;
using System.Windows.Interop;
using Microsoft.Win32;

namespace OpticalDriveCheck.Model
{
    /***********************************************************************/
    /*  csODDDiags DLL class                                               */
    /***********************************************************************/
    class csODDDiags
    {
        /******************/
        /*  Variables     */
        /******************/

        internal const bool RUN_TESTS = true;
        internal const bool DEBUG_QUICK = false;
        internal const uint ODDDIAG_OVERALL_TIMEOUT = 600;      //10 minutes
        /// <summary>
        /// bVisionVersionCheck compares the whole "Version:" line printed by odd-diags.exe with
        /// this string character for character, so any difference anywhere in that line makes the
        /// check return false.
        /// </summary>
        internal const string ODD_DIAGS_VERSION = "Version: 3.16.1, timestamp: Feb 3 2012 14:56:21 0563";
        /// <summary>
        /// Upper LBA cap used by GenerateTestParameter: discs whose last used sector is at or above
        /// it have their end-of-disc read range and random-read range limited to this address.
        /// </summary>
        internal const uint ODDDIAG_MAX_LBA = 160000;
        /// <summary>
        /// GetMediaInfo treats a disc whose last used sector address is at or below this count as
        /// blank, whatever the IMAPI2 blank heuristic reported.
        /// </summary>
        internal const uint BLANK_CHECK_BLOCKS_THRESHOLD = 10;
        //  error codes from odd-diags.exe
        const uint ODDDIAG_TEST_PASS = 0x00000000;
        /// <summary>
        /// Also serves as the "nothing chosen yet" value: ODDInfo.DriveIndex and DriveSelected
        /// start at it, and it is far outside the four-slot ODDDrivesTest array.
        /// </summary>
        internal const uint ODDDIAG_TEST_NOT_STARTED = 0xffffffff;

        internal const uint ODDDIAG_ERROR_PASS_NOT_DETECTED = 0xFFFFFFFE;
        /// <summary>
        /// These codes are produced by this class rather than parsed from odd-diags.exe output:
        /// START_PROCESS_ERROR, PROCESS_TERMINATED and UNKNOWN_EXCEPTION come from ODDDiagsTest,
        /// and ERASE_EXCEPTION comes from the erase methods. bgRunDiags_DoWork treats the three
        /// process codes as non-reportable unless the subtest timed out, and ERASE_EXCEPTION as
        /// non-reportable.
        /// </summary>
        internal const uint START_PROCESS_ERROR = 0xFFFFFFFD;
        internal const uint PROCESS_TERMINATED = 0xFFFFFFFC;
        internal const uint ERASE_EXCEPTION = 0xFFFFFFFB;
        internal const uint UNKNOWN_EXCEPTION = 0xFFFFFFF0;

        //  sequential read test, see sequential-setup.cpp
        internal const int SEQVER_LEN_BEGIN_FULL_10MB = 4;	//  len_mb_begin
        internal const int SEQVER_BLOCKS_PER_10MB = 5120;
        /// <summary>
        /// Block counts assume 2048-byte sectors: 5120 blocks × 2048 bytes is 10 MiB, and this
        /// value is 4 × 5120 − 1 = 20479, the last LBA of the first four 10 MiB steps.
        /// </summary>
        internal const int SEQVER_LEN_BEGIN_FULL_BLOCK = 20479;
        internal const int SEQVER_LEN_BEGIN_QUICK_2MB = 5;	//  quick_len_mb_begin
        internal const int SEQVER_BLOCKS_PER_2MB = 1024;
        /// <summary>
        /// Quick-mode counterpart: 5 × 1024 − 1 = 5119, the last LBA of five 2 MiB steps.
        /// </summary>
        internal const int SEQVER_LEN_BEGIN_QUICK_BLOCK = 5119;
        internal const int SEQVER_TIME_SETUP = 2;	//  overhead constant estimated time
        internal const int SEQVER_TIME_PER_10MB = 15;	//  estimate of time for every 10MB read
        internal const int SEQVER_TIME_PER_2MB = 3;	//  estimate of time for every 2MB in quick

        internal const int SEQVER_LEN_READ_END_MB = 1;
        /// <summary>
        /// 512 blocks of 2048 bytes is 1 MiB; GenerateTestParameter starts the end-of-disc read
        /// this many blocks before the last used sector.
        /// </summary>
        internal const int SEQVER_LEN_READ_END_BLOCKS = 512;
        /// <summary>
        /// InitEstimatedTime uses this as the whole estimate for the end-of-disc read.
        /// </summary>
        internal const int SEQVER_TIME_READ_END = 2;

        //  random read test,   see random-setup.cpp
        internal const int RANDOMTEST_TIME_PER_20MB_ONEPERCENT = 8;
        /// <summary>
        /// These values size the random read in GenerateTestParameter. 22 × 10240 / 8 gives the
        /// number of blocks that fit the time budget. The estimate is percentage × 8 × range /
        /// 10240 plus AVERAGE_SEEK_TIME, and large discs get RANDOMTEST_MAX_TOTAL_TIME.
        /// </summary>
        internal const int BLOCKS_PER_20MB = 10240;
        internal const int RANDOMTEST_MAX_TOTAL_TIME = 24;
        internal const int AVERAGE_SEEK_TIME = 2;
        internal const int RANDOMTEST_MAX_TIME = 22;

        //  WRC test, see optical-rw.cpp
        internal const int OPTICAL_WRC_TEST_TIME = 3;

        //  erase DVD-RW test, see cd-dvd-erase.cpp
        internal const int OPTICAL_ERASE_DASH_RW_TIME = 150;

        //  erase DVD+RW test, see cd-dvd-erase.cpp
        internal const int OPTICAL_ERASE_PLUS_RW_TIME = 3;


        //  Media check test, see MediaSupportCheck.cs
        internal const int DETECTION_TIMEOUT_SECONDS = 45;
        internal const int STRIKE_COUNT = 3;
        /// <summary>
        /// This is the length of ODDInfo.SupportMediaArray; CheckMediaSupported ignores any IMAPI
        /// profile value at or above it, so the array index stays in range.
        /// </summary>
        internal const int MediaSupportCheckProfileMaximum = 83;    //  just greater than the maximum supported value

        /// <summary>
        /// Client name that the erase methods pass to IMAPI2 when they take exclusive access and
        /// set ClientName.
        /// </summary>
        internal const string m_Client = "HP ODD";

        /// <summary>
        /// When true, bgRunDiags_DoWork writes a progress log, and ODDDiagsTest saves each
        /// odd-diags.exe output to a timestamped file in WORKING_DIR. bgRunDiags_ProgressChanged
        /// also appends timing lines to progressString.
        /// </summary>
        internal bool WRITE_DEBUG_FILES = false;
        /// <summary>
        /// When true, ODDDiagsTest reads a simulation file named by App.simulateFile in place of
        /// the child process output, if that file exists, and skips waiting for the process to
        /// exit.
        /// </summary>
        internal bool TEST_DEBUG_FILES = false;    //  Use debug output files 
        internal string DISPLAY_DEBUG_CONTENT = "NA";

        /// <summary>
        /// progressFile and progressString hold the debug progress log; InitEstimatedTime clears
        /// progressString, and the end of bgRunDiags_DoWork writes it out in one go.
        /// </summary>
        public System.IO.StreamWriter progressFile;
        public string progressString;
        public bool bODDDetectComplete;
        public bool bTestHasRun;
        /// <summary>
        /// Both workers must be assigned before a run. EraseTest, FullErase, ODDDiagsTest, the
        /// erase update handlers and the timeout handler call ReportProgress on them directly.
        /// BackgroundWorker.ReportProgress throws InvalidOperationException unless
        /// WorkerReportsProgress is set.
        /// </summary>
        public BackgroundWorker bgRunTest;
        public BackgroundWorker bgFullErase;

        //Base Directory:  could be <ProgramFile>\HP Support Framework\Plugins\BranoFen\ or <Program64File(x86)>\HP Support Framework\Plugins\BranoFen\
        static internal string ODD_DIAGS_DIR = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "BranoFen");
        /// <summary>
        /// ODD_DIAGS_DIR is a folder next to the application base directory that holds
        /// odd-diags.exe and odd-diags.msg; this field is its absolute form.
        /// </summary>
        static internal string ODD_DIAGS_DIR_FULL_PATH = Path.GetFullPath(ODD_DIAGS_DIR);

        /// <summary>
        /// Per-machine scratch folder under CommonApplicationData. odd-diags.exe runs with it as
        /// working directory, and CreateTempFiles copies the message file into it.
        /// </summary>
        internal string WORKING_DIR = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), @"MellaDor\HP Support Framework\RESOURCES\TEMP\BranoFen");

        //Which subtests to execute
        public bool[] SubtestEnable = new bool[]{true,	// 0 ODD_PROGRESS_NOT_STARTED
                                                true,	// 1 ODD_PROGRESS_PRETEST
                                                true,	// 2 ODD_PROGRESS_SEQ_READ_BEGIN
                                                false,	// 3 ODD_PROGRESS_SEQ_READ_END
                                                false,	// 4 ODD_PROGRESS_RANDOM_READ
                                                false,	// 5 ODD_PROGRESS_OPTICAL_WRC
                                                false,	// 6 ODD_PROGRESS_ERASE
                                                false,	// 7 ODD_PROGRESS_PRE_ERASE
                                                true,	// 8 ODD_PROGRESS_COMPLETE
                                                false };// 9 ODD_PROGRESS_MAX

        //Runtime Estimate
        // Read Beginning			~15 seconds
        // Read end					~ 2 seconds
        // seek/ random read test	3-22 seconds
        // WRC test					~ 3 seconds
        // DVD+RW Erase				~120 seconds
        // DVD-RW Erase				~120 seconds
        // Subtest Time-Out Safety Seconds	

        public int[] SubtestTimeOutSeconds = new int[]{	 0			//  0 ODD_PROGRESS_NOT_STARTED
                                                        ,0			//  1 ODD_PROGRESS_PRETEST
                                                        ,300			//  2 ODD_PROGRESS_SEQ_READ_BEGIN
                                                        ,20			//  3 ODD_PROGRESS_SEQ_READ_END
                                                        ,60			//  4 ODD_PROGRESS_RANDOM_READ
                                                        ,300			//  5 ODD_PROGRESS_OPTICAL_WRC
                                                        ,600			//  6 ODD_PROGRESS_ERASE
                                                        ,0			//  7 ODD_PROGRESS_PRE_ERASE
                                                        ,600			//  8 ODD_PROGRESS_COMPLETE
                                                        ,0};			//  9 ODD_PROGRESS_MAX

        /// <summary>
        /// Display names indexed by ODD_PROGRESS_TYPES. The ODDInfo constructor copies entries 0 to
        /// 8 into Subtests[i].Name, and debug log lines quote them. The array has one entry more
        /// than Subtests, for ODD_PROGRESS_MAX.
        /// </summary>
        public static string[] SubProgressNames = new string[] { "Not Started",             //  0 ODD_PROGRESS_NOT_STARTED
                                                                 "Pretest",                 //  1 ODD_PROGRESS_PRETEST
                                                                 "Seqential Read disc beginning",   //  2 ODD_PROGRESS_SEQ_READ_BEGIN
                                                                 "Seqential Read disc end",         //  3 ODD_PROGRESS_SEQ_READ_END
                                                                 "Random Read Test",        //  4 ODD_PROGRESS_RANDOM_READ
                                                                 "OpticalWRCTest",          //  5 ODD_PROGRESS_OPTICAL_WRC
                                                                 "EraseTest",               //  6 ODD_PROGRESS_ERASE
                                                                 "Pre-EraseTest",           //  7 ODD_PROGRESS_PRE_ERASE
                                                                 "Complete",                //  8 ODD_PROGRESS_COMPLETE
                                                                 ""};                       //  9 ODD_PROGRESS_MAX

        ///************  CLASSES for managing ODD drives ******************/
        public class ODDInfo
        {
            /// <summary>
            /// ODDInfo holds one drive's identity, media state and run results. FindDrives creates
            /// one per recorder, the media methods below fill the media fields, and the test
            /// methods write Subtests and timing. BytesPerSector turns used bytes into sector
            /// addresses in GetMediaInfo.
            /// </summary>
            public const uint BytesPerSector = 2048;

            public ODD_PROGRESS_TYPES TestState;
            /// <summary>
            /// Position of this drive in the WMI Win32_CDROMDrive enumeration, set by
            /// IsMediaLoaded; it starts as ODDDIAG_TEST_NOT_STARTED until a match is found.
            /// </summary>
            public uint DriveIndex;

            public ulong Size = 0;
            public long TotalSectors;
            /// <summary>
            /// Last used sector address from GetMediaInfo (used bytes / 2048 − 1);
            /// GenerateTestParameter builds every read range from it.
            /// </summary>
            public long LastAccessibleSectorAdd;

            public string Model;
            public string DriveLetter;
            public string FirmwareVersion;
            public bool bDriveError;
            public bool bDriveWarning;

            public bool bReadError;
            public bool bReadWarning;
            public uint readErrorIndex;
            public uint readErrorWarningCode;

            public bool bWriteError;
            public bool bWriteWarning;
            public uint writeErrorWarningCode;

            public bool bEraseError;
            public uint eraseErrorCode;

            public bool bMediaDetectionTimeout;
            public bool isMediaLoaded;
            public bool isMediaLoadedLast ;
            public bool bRunTest = false;

            public bool isMediaWriteSupported ;
            public bool isMediaBlank;
            public bool isMediaWriteOnce;
            public Random MyRandom;

            public string SupportMediaString;
            /// <summary>
            /// Indexed by IMAPI profile value and filled by CheckMediaSupported; the constructor
            /// creates 83 entries, all false.
            /// </summary>
            public bool[] SupportMediaArray;
            public IMAPI_PROFILE_TYPE MediaType = IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_INVALID;
            public ManagementObject ManageObjODD;


            public string UniqueID;

            /// <summary>
            /// One entry per ODD_PROGRESS_TYPES value below ODD_PROGRESS_MAX, indexed by casting
            /// the enum. Because SubtestsStruct is a struct, code writes through Subtests[i].field
            /// so that the array element itself changes; a copy in a local would not.
            /// </summary>
            public SubtestsStruct[] Subtests;

            public bool bPreEraseDone;

            public DateTime TimeStart;
            public int PercentComplete;
            public int TimeRemaining;
            public int EstTotalTime;

            /// <summary>
            /// Full-erase progress, seeded by bgEraseDisc_DoWork and then overwritten by
            /// discFullErase_Update on each IMAPI2 update.
            /// </summary>
            public EraseInfo eraseInfo;

            public class EraseInfo
            {
                public int elapsedSeconds;
                public int estimatedTotalSeconds;
            }

            /// <summary>
            /// Checks WMI first: the Win32_CDROMDrive entry whose Drive property equals DriveLetter
            /// supplies MediaLoaded and sets DriveIndex to its position. Only when that gives false
            /// does the method ask IMAPI2, where a nonzero first current profile counts as loaded.
            /// If no WMI entry matches, DriveIndex and isMediaLoaded keep their earlier values.
            /// </summary>
            public bool IsMediaLoaded()
            {
                MsftDiscRecorder2 discRecorder = null;

                ManagementObjectSearcher DriveSearcher = new ManagementObjectSearcher("Select * from Win32_CDROMDrive");
                ManagementObjectCollection driveResults = DriveSearcher.Get();
                uint objectNumber = 0;
                foreach (ManagementObject drive in driveResults)
                {
                    if ((string)drive.Properties["Drive"].Value == DriveLetter)
                    {
                        DriveIndex = objectNumber;
                        isMediaLoaded = (bool)drive.Properties["MediaLoaded"].Value;
                        break;
                    }
                    objectNumber++;

                }

                // A true from WMI is returned without creating an IMAPI2 recorder.
                if (isMediaLoaded == true)
                {
                    return isMediaLoaded;
                }

                try
                {
                    // Any failure to create or bind the recorder, for example an unknown UniqueID,
                    // is reported as no media.
                    discRecorder = new MsftDiscRecorder2Class();
                    discRecorder.InitializeDiscRecorder(UniqueID);
                }
                catch
                {
                    isMediaLoaded = false;
                    return isMediaLoaded;
                }

                try
                {
                    // CurrentProfiles lists the profiles of the inserted disc, and a first entry
                    // of 0 counts as no media. An empty array makes GetValue(0) throw, which also
                    // ends in false through the catch.
                    if ((int)discRecorder.CurrentProfiles.GetValue(0) != 0)
                    {
                        isMediaLoaded = true;
                    }
                    else
                        isMediaLoaded = false;
                }
                catch
                {
                    isMediaLoaded = false;
                }
                finally
                {
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }

                return isMediaLoaded;
            }

            /// <summary>
            /// Sets isMediaWriteSupported, isMediaWriteOnce, isMediaBlank and
            /// LastAccessibleSectorAdd for TestEnableInit and GenerateTestParameter. It refreshes
            /// MediaType through GetMediaType, then uses IMAPI2's blank heuristic for writable
            /// media. Finally the volume's used space can override the blank result. Errors in the
            /// IMAPI2 part are wrapped in a GARRIRAException and the size check still runs.
            /// </summary>
            public void GetMediaInfo()
            {
                MsftDiscFormat2Data dataWriter = null;
                MsftDiscRecorder2 discRecorder = null;
                bool bBlank = false;

                try
                {
                    discRecorder = new MsftDiscRecorder2Class();
                    try
                    {
                        // A failed initialization is only captured here; the support checks below
                        // still run, and anything they throw is handled by the outer catch.
                        discRecorder.InitializeDiscRecorder(UniqueID);
                    }
                    catch (Exception initEx)
                    {
                        string exceptionString = initEx.Message;
                    }
                    dataWriter = new MsftDiscFormat2DataClass();
                    GetMediaType();
                    // Read-only profiles skip the IMAPI2 support checks, so they are never marked
                    // writable and never queried for blankness.
                    if (MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_ROM ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVDROM ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CDROM ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_ROM)
                    {
                        bBlank = false;
                        isMediaWriteSupported = false;
                    }
                    else if (dataWriter.IsRecorderSupported(discRecorder))
                    {
                        if (dataWriter.IsCurrentMediaSupported(discRecorder))
                        {
                            isMediaWriteSupported = true;
                        }
                        else
                        {
                            isMediaWriteSupported = false;
                        }
                    }
                    else
                    {
                        isMediaWriteSupported = false;
                    }

                    // Recordable-once profiles; TestEnableInit uses this flag to leave out the
                    // erase subtest on blank write-once media.
                    if (MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_SEQUENTIAL ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_RANDOM_RECORDING ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_RECORDABLE ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_LAYER_JUMP ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_SEQUENTIAL ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RECORDABLE ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R_DUAL ||
                        MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_RECORDABLE)
                    {
                        isMediaWriteOnce = true;
                    }
                    else
                    {
                        isMediaWriteOnce = false;
                    }

                    // MediaHeuristicallyBlank needs the recorder attached to the format object, so
                    // it is only queried for writable media.
                    if (isMediaWriteSupported)
                    {
                        dataWriter.Recorder = discRecorder;
                        bBlank = dataWriter.MediaHeuristicallyBlank;
                    }
                }
                catch (Exception ex)
                {
                    GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                }
                finally
                {
                    if (dataWriter != null)
                        Marshal.ReleaseComObject(dataWriter);
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }

                // Used space, not capacity, sets the last sector: 41,943,040 used bytes / 2048 =
                // 20480 sectors, giving address 20479. A drive that is not ready gets 0. If no
                // volume matches DriveLetter plus a backslash, the field keeps its earlier value,
                // and DriveInfo errors are ignored.
                DriveInfo[] drives = System.IO.DriveInfo.GetDrives();
                string strDriveName = DriveLetter + @"\";
                try
                {
                    foreach (DriveInfo DI in drives)
                    {
                        if (DI.Name == strDriveName)
                        {
                            if (DI.IsReady == true)
                            {
                                LastAccessibleSectorAdd = ((DI.TotalSize - DI.TotalFreeSpace) / BytesPerSector) - 1;
                            }
                            else
                            {
                                LastAccessibleSectorAdd = 0;
                            }
                        }
                    }
                }
                catch
                {
                }
                // A disc with 10 or fewer used sectors counts as blank whatever the heuristic
                // said; this also covers the not-ready case, where the address is 0.
                if (LastAccessibleSectorAdd <= BLANK_CHECK_BLOCKS_THRESHOLD)
                {
                    bBlank = true;
                }

                isMediaBlank = bBlank;
            }
            /// <summary>
            /// Reads the first current profile of the inserted disc into MediaType and returns it.
            /// Any failure, including a disc with no current profile, stores and returns
            /// IMAPI_PROFILE_TYPE_INVALID.
            /// </summary>
            public IMAPI_PROFILE_TYPE GetMediaType()
            {
                MsftDiscRecorder2 discRecorder = null;

                try
                {
                    discRecorder = new MsftDiscRecorder2Class();
                    discRecorder.InitializeDiscRecorder(UniqueID);

                    MediaType = (IMAPI_PROFILE_TYPE)discRecorder.CurrentProfiles.GetValue(0);

                    return MediaType;
                }
                catch
                {
                    MediaType = IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_INVALID;
                    return MediaType;
                }
                finally
                {
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }
            }
            /// <summary>
            /// Marks SupportMediaArray[profile] true for each profile the recorder supports.
            /// Entries are only ever set, never cleared, so a second call on the same ODDInfo keeps
            /// the earlier marks. Failures are wrapped in a GARRIRAException and leave the array as
            /// far as it got.
            /// </summary>
            public void CheckMediaSupported()
            {
                MsftDiscRecorder2 discRecorder = null;

                try
                {
                    discRecorder = new MsftDiscRecorder2Class();

                    // can create the Recorder anytime
                    try
                    {
                        discRecorder.InitializeDiscRecorder(UniqueID);
                    }
                    catch (Exception ex)
                    {
                        GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                    }


                    // Check all the supported profile modes that this recorder supports
                    foreach (IMAPI_PROFILE_TYPE mediaType in discRecorder.SupportedProfiles)
                    {
                        int mediax = ((int)mediaType);
                        if (mediax < MediaSupportCheckProfileMaximum)
                        {
                            SupportMediaArray[mediax] = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                }
                finally
                {
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }
            }

            /// <summary>
            /// Builds a comma-separated list of the recorder's supported media. Each profile is
            /// mapped to a resource key by GetProfileTypeIndexString and translated through the
            /// csSettings object in Application.Current.Properties, then appended in enumeration
            /// order. Unknown profiles give an empty key and are skipped. On any exception
            /// SupportMediaString keeps its previous value, since it is only assigned after the
            /// loop.
            /// </summary>
            public void GetSupportedMediaString()
            {
                MsftDiscRecorder2 discRecorder = null;

                try
                {
                    discRecorder = new MsftDiscRecorder2Class();

                    // can create the Recorder anytime
                    try
                    {
                        discRecorder.InitializeDiscRecorder(UniqueID);
                    }
                    catch (Exception ex)
                    {
                        GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                    }

                    string supportedString = "";

                    // Check all the supported profile modes that this recorder supports
                    foreach (IMAPI_PROFILE_TYPE mediaType in discRecorder.SupportedProfiles)
                    {
                        string profileStr = GetProfileTypeIndexString(mediaType);
                        if (!string.IsNullOrEmpty(profileStr))
                        {
                            var mySettings = (csSettings)Application.Current.Properties["csSettings"];
                            profileStr = mySettings.getResourceTranslation(profileStr);
                            // The translated text is compared, so this filter depends on the
                            // translation giving these exact names. Sequential DVD-RW and BD-R
                            // entries are dropped, and the sequential DVD-R DL entry is shown as
                            // plain "DVD-R DL". Example: CD-R, DVD-R DL Seq and BD-R Seq give
                            // "CD-R, DVD-R DL".
                            if ((profileStr == "DVD-RW Seq") || (profileStr == "BD-R Seq"))
                            {
                                //skip
                            }
                            else if (profileStr == "DVD-R DL Seq")
                            {
                                if (supportedString.Length > 0)
                                {
                                    supportedString += ", ";
                                }
                                supportedString += "DVD-R DL";
                            }
                            else
                            {
                                if (supportedString.Length > 0)
                                {
                                    supportedString += ", ";
                                }
                                supportedString += profileStr;

                            }
                        }
                    }

                    SupportMediaString = supportedString;

                }
                catch
                {
                }
                finally
                {
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }
            }
            /// <summary>
            /// Maps a profile to a display label; any profile not listed, including INVALID, gives
            /// an empty string.
            /// </summary>
            public string GetProfileTypeString(IMAPI_PROFILE_TYPE profileType)
            {
                var mySettings = (csSettings)Application.Current.Properties["csSettings"];

                switch (profileType)
                {
                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CDROM:
                        return "CD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_RECORDABLE:
                        return "CD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_REWRITABLE:
                        return "CD-RW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVDROM:
                        return "DVD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RECORDABLE:
                        return "DVD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_RAM:
                        return "DVD-RAM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R:
                        return "DVD+R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW:
                        return "DVD+RW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R_DUAL:
                        return "DVD+R DL";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE:
                        return "DVD-RW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL:
                        return "DVD-RW Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_SEQUENTIAL:
                        return "DVD-R DL Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL:
                        return "DVD+RW DL";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_ROM:
                        return "HD DVD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_RECORDABLE:
                        return "HD DVD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_RAM:
                        return "HD DVD-RAM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_ROM:
                        return "BD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_SEQUENTIAL:
                        return "BD-R Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_RANDOM_RECORDING:
                        return "BD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_REWRITABLE:
                        return "BD-RE";

                    default:
                        return String.Empty;
                }
            }

            /// <summary>
            /// Returns the resource key that GetSupportedMediaString passes to
            /// getResourceTranslation. The keys differ from GetProfileTypeString's labels for the
            /// plus, HD DVD and sequential types, for example DVDPlusR_DL instead of "DVD+R DL".
            /// </summary>
            public string GetProfileTypeIndexString(IMAPI_PROFILE_TYPE profileType)
            {
                switch (profileType)
                {
                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CDROM:
                        return "CD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_RECORDABLE:
                        return "CD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_REWRITABLE:
                        return "CD-RW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVDROM:
                        return "DVD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RECORDABLE:
                        return "DVD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_RAM:
                        return "DVD-RAM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R:
                        return "DVDPlusR";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW:
                        return "DVDPlusRW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_R_DUAL:
                        return "DVDPlusR_DL";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE:
                        return "DVD-RW";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL:
                        return "DVD-RW_Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_R_DUAL_SEQUENTIAL:
                        return "DVD-R_DL_Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL:
                        return "DVDPlusRW_DL";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_ROM:
                        return "HD_DVD_ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_RECORDABLE:
                        return "HD_DVD_R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_HD_DVD_RAM:
                        return "HD_DVD_RAM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_ROM:
                        return "BD-ROM";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_SEQUENTIAL:
                        return "BD-R_Sequential";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_R_RANDOM_RECORDING:
                        return "BD-R";

                    case IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_REWRITABLE:
                        return "BD-RE";

                    default:
                        return String.Empty;
                }
            }

            /// <summary>
            /// Sizes Subtests to nine entries (ODD_PROGRESS_MAX) and names them from
            /// SubProgressNames, so that array must have at least nine entries. DriveLetter,
            /// UniqueID, Model and FirmwareVersion are filled in afterwards by FindDrives.
            /// </summary>
            public ODDInfo()
            {
                TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED; 
                bDriveError = false;
                bDriveWarning = false;

                Subtests = new SubtestsStruct[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_MAX];
                SupportMediaArray = new bool[MediaSupportCheckProfileMaximum];
                for (int i = 0; i < MediaSupportCheckProfileMaximum; i++)
                {
                    SupportMediaArray[i] = false;
                }

                MyRandom = new Random();

                DriveIndex = ODDDIAG_TEST_NOT_STARTED;

                for (uint i = 0; i <= ((uint)ODD_PROGRESS_TYPES.ODD_PROGRESS_MAX - 1); i++)
                {
                    Subtests[i].Name = csODDDiags.SubProgressNames[i];
                }
                eraseInfo = new EraseInfo();
            }

            /// <summary>
            /// Adds TimeRemaining of entries 0 through 7 and leaves out ODD_PROGRESS_COMPLETE (8).
            /// Example for a read-only run: 0 + 0 + 62 + 2 + 17 + 0 + 0 + 0 = 81 seconds.
            /// </summary>
            public int SumSubtestTimeRemaining()
            {
                int timeRemaining = 0;
                for (int i = 0; i < (((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_MAX) - 1); i++)
                {
                    timeRemaining += Subtests[i].TimeRemaining;
                }

                return timeRemaining;
            }
        } //class ODDInfo


        /// <summary>
        /// Per-subtest record in ODDInfo.Subtests. InitEstimatedTime, GenerateTestParameter and
        /// bgRunDiags_ProgressChanged write its timing and progress. The LBA range and coverage
        /// build the odd-diags.exe arguments. ODDDiagsTest, the timeout handler and
        /// bgRunDiags_DoWork write its error state.
        /// </summary>
        public struct SubtestsStruct
        {
            public string Name;
            public DateTime TimeStart;
            public int PercentComplete;
            public int TimeRemaining;
            public int EstTotalTime;
            public bool bReportableError;
            public bool bReportableWarning;
            public bool bTimeout;
            public string strResultText;
            public string strErrorMsg;
            public UInt32 ErrorCode;
            public int RandomTestPercentage;
            public long LastStartLBA;
            public long StartLBA;
            public long EndLBA;
        } ;

        /// <summary>
        /// Subtest index for Subtests, SubtestEnable, SubtestTimeOutSeconds and SubProgressNames,
        /// so the numeric values must stay in step with those arrays. The aliases at the end share
        /// values with earlier members and index the same entries.
        /// </summary>
        public enum ODD_PROGRESS_TYPES
        {
            ODD_PROGRESS_NOT_STARTED = 0,	//	0
            ODD_PROGRESS_PRETEST,	//	1
            ODD_PROGRESS_SEQ_READ_BEGIN,	//	2
            ODD_PROGRESS_SEQ_READ_END,	//	3
            ODD_PROGRESS_RANDOM_READ,	//	4
            ODD_PROGRESS_OPTICAL_WRC,	//	5
            ODD_PROGRESS_ERASE,	//	6
            ODD_PROGRESS_PRE_ERASE,	//	7
            ODD_PROGRESS_COMPLETE,	//	8
            ODD_PROGRESS_MAX,		//	9
            // The names the results page uses for the same subtests
            ODD_PROGRESS_SEQ_READ_MID = ODD_PROGRESS_SEQ_READ_END,
            ODD_PROGRESS_VERIFY_INIT = ODD_PROGRESS_RANDOM_READ,
            ODD_PROGRESS_SEQ_WRITE = ODD_PROGRESS_OPTICAL_WRC,
            ODD_PROGRESS_SEQ_ERASE = ODD_PROGRESS_ERASE
        };

        public enum ODD_SUPPORT_DISC_TYPES
        {
            CD_ROM_TYPE = 0,
            CD_R_TYPE,
            CD_RW_TYPE,
            DVD_ROM_TYPE,
            DVD_R_TYPE,
            DVD_RAM_TYPE,
            DVD_PLUS_R_TYPE,
            DVD_PLUS_RW_TYPE,
            DVD_PLUS_R_DL_TYPE,
            DVD_RW_TYPE,
            DVD_R_DL_TYPE,
            DVD_PLUS_RW_DL_TYPE,
            HD_DVD_R_TYPE,
            HD_DVD_RAM_TYPE,
            BD_ROM_TYPE,
            BD_R_TYPE,
            BD_RE_TYPE,
            DISC_TYPE_MAX
        }

        public bool bFirstDetection = true;
        /// <summary>
        /// Index into ODDDrivesTest for the methods that take no drive index: TestInit,
        /// TestEnableInit, GenerateTestParameter, the erase setup, the erase handlers and the
        /// timeout handler. It must name a filled slot before any of them runs.
        /// </summary>
        public uint DriveSelected = ODDDIAG_TEST_NOT_STARTED;

        // List of all ODD drives found after each detection call
        public ODDInfo[] ODDDrivesTest = new ODDInfo[4];


        /// <summary>
        /// Snapshot of the user's Autoplay setting, taken by GetAutoplayConfiguration and written
        /// back by RestoreAutoplaySetting; it is static, so all instances share it.
        /// </summary>
        public static int disableAutoplayValue = 0;
        public static bool isAutoplayKeyAvailable = false;


        /// <summary>
        /// Creates WORKING_DIR if needed and copies odd-diags.msg into it, overwriting an older
        /// copy; any I/O failure returns false instead of throwing.
        /// </summary>
        internal bool CreateTempFiles()
        {
            try
            {
                Directory.CreateDirectory(WORKING_DIR);

                //  copy msgfile to working directory
                File.Copy(Path.Combine(ODD_DIAGS_DIR, "odd-diags.msg"), Path.Combine(WORKING_DIR, "odd-diags.msg"), true);
                return true;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// Removes only the copied message file. WORKING_DIR and any debug output stay, and errors
        /// are ignored.
        /// </summary>
        internal void DeleteTempFiles()
        {
            try
            {
                File.Delete(Path.Combine(WORKING_DIR, "odd-diags.msg"));
            }
            catch
            {
            }
        }

        /// <summary>
        /// The process of doing all the tests, but not the Full Erase. Minimum Media Check Hardcoded.
        /// Using a BGWorker from primary UI, the UX is not blocked on this Thread
        /// </summary>
        /// <param name="sender">bgRunDiags</param>
        /// <param name="e">BGrunDiags.Run(UI thread) all tests or Full Erase(this thread) and wait until completion</param>
        public void bgRunDiags_DoWork(object sender, DoWorkEventArgs e)
        {
            
        // Runs the subtests in a fixed order: pre-erase, then the read at the disc start, then the
        // end-of-disc read only if the first read passed. Next come the random read and the write
        // test, then the erase only if the write test did not fail. e.Argument must be a boxed
        // uint index into ODDDrivesTest. Each step is gated by SubtestEnable. Any exception ends
        // the run and is wrapped in a GARRIRAException without rethrowing.
        try
        {
            uint errorCode = 0;
            string subtestString;
            // bFull is passed as InitEstimatedTime's bQuick argument and to ODDDiagsTest, so false
            // here selects the full-length time estimates.
            bool bFull = false;
            bool bPreEraseDone = false;
            bool bFailCondition = false;

            Directory.CreateDirectory(WORKING_DIR);  //  working directory is required by odd_diags.exe

            // This flag is only set here; nothing in this class clears it.
            Application.Current.Properties["testRunning"] = true;

            // A value other than a boxed uint from RunWorkerAsync throws InvalidCastException
            // here, which the catch at the end absorbs.
            uint driveArrayIndex = (uint)e.Argument;
            ODDInfo ODDInfo = ODDDrivesTest[driveArrayIndex];
    
            // TestEnableInit must come first because both the time estimate and the LBA ranges
            // read SubtestEnable. GenerateTestParameter must follow InitEstimatedTime because it
            // replaces the random-read time that InitEstimatedTime leaves at 0.
            TestEnableInit(ODDInfo);
            InitEstimatedTime(driveArrayIndex, bFull);  // estimates the time the subtests will take

            GenerateTestParameter();            //  some subtest use variable transfer lengths

            if (WRITE_DEBUG_FILES == true)
            {
                progressFile = new System.IO.StreamWriter(WORKING_DIR + String.Format("ODDCheck-Prog_Run{0}.txt", "full"));
                progressFile.WriteLine(@"Hello....");
            }

            // The drive-level start time feeds the overall percent in bgRunDiags_ProgressChanged.
            // NOT_STARTED and PRETEST are marked finished with no time, so they add nothing to the
            // remaining-time sum.
            ODDInfo.TimeStart = DateTime.Now; //Begin the Drive Test Timer tally
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED;
            ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableWarning = false;
            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = 0;
            ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;
            ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
            ODDInfo.Subtests[(int)ODDInfo.TestState].EstTotalTime = 0;

            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_PRETEST;
            ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableWarning = false;
            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = 0;
            ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;
            ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
            ODDInfo.Subtests[(int)ODDInfo.TestState].EstTotalTime = 0;
            // TestState is PRETEST at this point, so this 100 is booked on the pretest entry.
            bgRunTest.ReportProgress(100, driveArrayIndex);  //update the UI with the test progress
            Thread.Sleep(50);
            Thread.Sleep(50);

            //  Pre-erase test
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_PRE_ERASE;
            // Pre-erase runs only when TestEnableInit enabled it. Its result is stored like the
            // others, but it never stops the later subtests.
            if (SubtestEnable[(int)ODDInfo.TestState] == true)
            {
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
                errorCode = EraseTest(driveArrayIndex);
                bPreEraseDone = true;
                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += string.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                }


                // A subtest's ErrorCode may already hold a code set during the run. Only when it
                // is still 0 is the returned code copied in and flagged reportable. An
                // ERASE_EXCEPTION is kept as the code but not reported.
                if (errorCode != ODDDIAG_TEST_PASS)
                {
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;
                    }

                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ERASE_EXCEPTION)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                    }
                }
            }//if (SubtestEnable[(int)ODDInfo.TestState] == true)

            //  Sequential READ test at beginning of media
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN;

            if (SubtestEnable[(int)ODDInfo.TestState] == true)
            {
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
                // DriveSelected, not driveArrayIndex, names the device in the argument (ODD0, ODD1
                // and so on), so the two must refer to the same drive. The LBA range comes from
                // GenerateTestParameter.
                subtestString = string.Format("-subtest=SequentialReadTest -DeviceID=ODD{0} -StartLBA={1} -EndLBA={2} -Interactive=false"
                                            , DriveSelected, ODDInfo.Subtests[(int)ODDInfo.TestState].StartLBA, ODDInfo.Subtests[(int)ODDInfo.TestState].EndLBA);
                errorCode = ODDDiagsTest(driveArrayIndex, bFull, subtestString, ODDInfo.TestState);

                // Forced to finished whatever the outcome, so a killed or failed subtest leaves no
                // time in the remaining-time sum.
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
                ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;

                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += string.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                }


                if (errorCode != ODDDIAG_TEST_PASS)
                {
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;
                    }

                    // Start, terminate and unknown failures are kept as the code but not reported
                    // as drive faults. The exception is when the timeout handler marked this
                    // subtest as timed out, in which case it stays reportable.
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].bTimeout == false)
                    {
                        if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == START_PROCESS_ERROR ||
                            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == UNKNOWN_EXCEPTION ||
                            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == PROCESS_TERMINATED)
                        {
                            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                        }
                    }
                    
                    // If sequential read at beginning fails, skip long scans
                    ODDInfo.Subtests[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END].PercentComplete = 100;
                    ODDInfo.Subtests[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END].TimeRemaining = 0;
                    ODDInfo.Subtests[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END].EstTotalTime = 0;
                    ODDInfo.Subtests[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END].TimeStart = DateTime.Now;
                }

                else
                {
                    Thread.Sleep(50);
                    //  Sequential READ test at end of media
                    ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END;
                    // TestState was advanced before this check, so the progress reports and any
                    // timeout from this run are booked on the end-of-disc entry.
                    if (SubtestEnable[(int)ODDInfo.TestState] == true)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
                        subtestString = string.Format("-subtest=SequentialReadTest -DeviceID=ODD{0} -StartLBA={1} -EndLBA={2} -Interactive=false"
                                        , DriveSelected, ODDInfo.Subtests[(int)ODDInfo.TestState].StartLBA, ODDInfo.Subtests[(int)ODDInfo.TestState].EndLBA);
                        errorCode = ODDDiagsTest(driveArrayIndex, bFull, subtestString, ODDInfo.TestState);

                        ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;

                        if (WRITE_DEBUG_FILES == true)
                        {
                            progressString += String.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                        }

                        if (errorCode != ODDDIAG_TEST_PASS)
                        {
                            if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                            {
                                ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                                ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;
                            }

                            if (ODDInfo.Subtests[(int)ODDInfo.TestState].bTimeout == false)
                            {
                                if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == START_PROCESS_ERROR ||
                                    ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == UNKNOWN_EXCEPTION ||
                                    ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == PROCESS_TERMINATED)
                                {
                                    ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                                }
                            }
                        }
                    }//if (SubtestEnable[(int)ODDInfo.TestState] == true)
                }
            }//if (SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] == true)

            Thread.Sleep(50);

            //  Run the random read test
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ;
            // The coverage percentage on the command line was set by GenerateTestParameter. It is
            // 1 with a narrow window on large discs and up to 100 on small ones.
            if (SubtestEnable[(int)ODDInfo.TestState] == true)
            {
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;

                subtestString = string.Format("-subtest=RandomReadTest -DeviceID=ODD{0} -StartLBA={1} -EndLBA={2} -PercentCoverage={3} -Interactive=false"
                                , DriveSelected, ODDInfo.Subtests[(int)ODDInfo.TestState].StartLBA, ODDInfo.Subtests[(int)ODDInfo.TestState].EndLBA
                                , ODDInfo.Subtests[(int)ODDInfo.TestState].RandomTestPercentage);

                errorCode = ODDDiagsTest(driveArrayIndex, bFull, subtestString, ODDInfo.TestState);

                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
                ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;

                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += String.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                }

                if (errorCode != ODDDIAG_TEST_PASS)
                {
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;
                    }
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].bTimeout == false)
                    {
                        if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == START_PROCESS_ERROR ||
                            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == UNKNOWN_EXCEPTION ||
                            ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == PROCESS_TERMINATED)
                        {
                            ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                        }
                    }
                }
            }//if (SubtestEnable[(int)ODDInfo.TestState] == true)

            Thread.Sleep(50);

            //  Optical WRC test
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC;
            if (SubtestEnable[(int)ODDInfo.TestState] == true)
            {
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
                subtestString = string.Format("-subtest=OpticalWRCTest -DeviceID=ODD{0} -VerifyMedia=false -Interactive=false"
                                            + " -UsingIMAPICalls=true -QuickErase=false -OverWriteDVDMINUSRW=true", DriveSelected);
                errorCode = ODDDiagsTest(driveArrayIndex, bFull, subtestString, ODDInfo.TestState);

                // When a pre-erase ran, the write test's entry is not forced to 100%, so its last
                // reported progress and time remain.
                if (bPreEraseDone == false)
                {
                    ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
                    ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;
                }

                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += string.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                }

                // Any non-pass result from the write test, reportable or not, sets bFailCondition
                // and so skips the erase below.
                if (errorCode != ODDDIAG_TEST_PASS)
                {
                    bFailCondition = true;
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;
                    }

                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].bTimeout == true)
                    {
                        bFailCondition = true;
                    }
                    else if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == START_PROCESS_ERROR ||
                             ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == UNKNOWN_EXCEPTION ||
                             ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == PROCESS_TERMINATED)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                        bFailCondition = true;
                    }

                }
            }//if (SubtestEnable[(int)ODDInfo.TestState] == true)
            Thread.Sleep(50);

            //  Erase DVD-RW test
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE;
            // The erase runs only after a passing write test, or when the write test was not
            // enabled, since bFailCondition is only set inside that block.
            if ((SubtestEnable[(int)ODDInfo.TestState] == true) && (bFailCondition == false))
            {
                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeStart = DateTime.Now;
                errorCode = EraseTest(driveArrayIndex);

                ODDInfo.Subtests[(int)ODDInfo.TestState].TimeRemaining = 0;
                ODDInfo.Subtests[(int)ODDInfo.TestState].PercentComplete = 100;

                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += string.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                }


                if (errorCode != ODDDIAG_TEST_PASS)
                {
                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ODDDIAG_TEST_PASS)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode = errorCode;
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = true;

                    }

                    if (ODDInfo.Subtests[(int)ODDInfo.TestState].ErrorCode == ERASE_EXCEPTION)
                    {
                        ODDInfo.Subtests[(int)ODDInfo.TestState].bReportableError = false;
                    }
                }
            }//if (SubtestEnable[(int)ODDInfo.TestState] == true)

            // ODD_PROGRESS_COMPLETE keeps the values InitEstimatedTime gave it;
            // SumSubtestTimeRemaining never counts it.
            ODDInfo.TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_COMPLETE; //END OF The TEST!
            if (WRITE_DEBUG_FILES == true)
            {
                progressString += string.Format("****  ({0}) Completed {1}  ****\r\n", driveArrayIndex, SubProgressNames[(int)ODDInfo.TestState]);
                progressFile.WriteLine(progressString);
                progressFile.Flush();
                progressFile.Close();
            }

        }//try
            catch (System.Exception Err)
            {
                // Exceptions are logged through GARRIRAException and not rethrown, so the worker
                // completes with no Error in its completion arguments.
                GARRIRAException excep = new GARRIRAException(GARRIRAException.SeverityLevel.INFORMATION, GARRIRAException.ExceptionType.HANDLED, Err);
            }
        }

        /// <summary>
        /// The Full Erase is call after the normal tests complete.
        /// </summary>
        /// <param name="sender">fullErase thread</param>
        /// <param name="e">Test performed after normal tests, runs the complete Erase Test for full </param>
        public void bgEraseDisc_DoWork(object sender, DoWorkEventArgs e)
        {
            // Worker body for the full erase; e.Argument is a boxed uint drive index. The
            // 1800-second estimate only stands until IMAPI2's first update, which replaces both
            // values.
            try
            {
                uint driveArrayIndex = (uint)e.Argument;
                ODDInfo ODDInfo = ODDDrivesTest[driveArrayIndex];

                ODDInfo.eraseInfo.estimatedTotalSeconds = 1800;
                ODDInfo.eraseInfo.elapsedSeconds = 0;
                FullErase(driveArrayIndex);  // Run full erase
            }
            catch (System.Exception Err)
            {
                GARRIRAException excep = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED,
                                                         Err);
            }
        }

        /// <summary>
        /// Primarily used by the BLANK type, this is a quick erase of the media
        /// </summary>
        /// <param name="DriveArrayIndex"></param>
        /// <returns>ODDDIAG_TEST_PASS on Completion</returns>
        public uint EraseTest(uint DriveArrayIndex)
        {
            // Quick erase through IMAPI2 with exclusive drive access. If the recorder or the
            // current media is not supported for erasing, nothing is erased and ODDDIAG_TEST_PASS
            // comes back. A COM failure in EraseMedia returns its HRESULT, and any other exception
            // returns ERASE_EXCEPTION.
            MsftDiscFormat2Erase discErase = null;
            MsftDiscRecorder2 recorder = null;

            uint errorCode = ODDDIAG_TEST_PASS;

            try
            {
                recorder = new MsftDiscRecorder2Class();
                discErase = new MsftDiscFormat2EraseClass();

                // The recorder is bound through DriveSelected; DriveArrayIndex is only used for
                // the final progress report.
                recorder.InitializeDiscRecorder(ODDDrivesTest[DriveSelected].UniqueID);
                recorder.AcquireExclusiveAccess(true, m_Client);

                if (discErase.IsRecorderSupported(recorder) && discErase.IsCurrentMediaSupported(recorder))
                {
                    discErase.Recorder = recorder;
                    discErase.FullErase = false;
                    discErase.ClientName = m_Client;

                    // The handler is attached only around EraseMedia and removed again afterwards,
                    // so a later EraseTest call does not report through it twice.
                    discErase.Update += new DiscFormat2Erase_EventHandler(discErase_Update);
                    try
                    {
                        discErase.EraseMedia();
                        errorCode = ODDDIAG_TEST_PASS;
                    }
                    catch (COMException erase_e)
                    {
                        // ErrorCode is a negative HRESULT, and the unchecked cast keeps its bit
                        // pattern as a large uint distinct from ODDDIAG_TEST_PASS.
                        errorCode = (uint)erase_e.ErrorCode;
                    }
                    discErase.Update -= new DiscFormat2Erase_EventHandler(discErase_Update);
                }
            }
            catch (System.Exception ex)
            {
                string exceptionString = ex.Message;
                errorCode = ERASE_EXCEPTION;

            }
            finally
            {
                if (discErase != null)
                    Marshal.ReleaseComObject(discErase);
                if (recorder != null)
                {
                    // Exclusive access is given back before the COM object is released.
                    recorder.ReleaseExclusiveAccess();
                    Marshal.ReleaseComObject(recorder);
                }

                // The final 100 goes through bgRunTest whether this ran as pre-erase or erase, and
                // it is booked on whatever TestState the drive holds.
                bgRunTest.ReportProgress(100, DriveArrayIndex);
            }

            return errorCode;
        }

        /// <summary>
        /// This is the erase reserved for the Full erase option
        /// </summary>
        /// <param name="DriveArrayIndex"></param>
        /// <returns>ODDDIAG_TEST_PASS on Completion</returns>
        public uint FullErase(uint DriveArrayIndex)
        {
            // Same steps as EraseTest, but FullErase is set and progress goes through
            // discFullErase_Update to bgFullErase and the drive's eraseInfo. It returns PASS, an
            // HRESULT, or ERASE_EXCEPTION on the same rules.
            MsftDiscFormat2Erase discErase = null;
            MsftDiscRecorder2 recorder = null;

            uint errorCode = ODDDIAG_TEST_PASS;

            try
            {
                recorder = new MsftDiscRecorder2Class();
                discErase = new MsftDiscFormat2EraseClass();

                recorder.InitializeDiscRecorder(ODDDrivesTest[DriveSelected].UniqueID);
                recorder.AcquireExclusiveAccess(true, m_Client);

                if (discErase.IsRecorderSupported(recorder) && discErase.IsCurrentMediaSupported(recorder))
                {
                    discErase.Recorder = recorder;
                    // The full erase option: unlike EraseTest's quick erase, the whole disc is erased.
                    discErase.FullErase = true;
                    discErase.ClientName = m_Client;

                    discErase.Update += new DiscFormat2Erase_EventHandler(discFullErase_Update);
                    try
                    {
                        discErase.EraseMedia();
                        errorCode = ODDDIAG_TEST_PASS;
                    }
                    catch (COMException erase_e)
                    {
                        errorCode = (uint)erase_e.ErrorCode;
                    }
                }
            }
            catch (System.Exception ex)
            {
                string exceptionString = ex.Message;
                errorCode = ERASE_EXCEPTION;
            }
            finally
            {
                if (discErase != null)
                    Marshal.ReleaseComObject(discErase);
                if (recorder != null)
                {
                    recorder.ReleaseExclusiveAccess();
                    Marshal.ReleaseComObject(recorder);
                }
                // The closing 100 goes to bgFullErase, the worker that runs bgEraseDisc_DoWork.
                bgFullErase.ReportProgress(100, DriveArrayIndex);
            }
            return errorCode;
        }
    
        /// <summary>
        /// UI Progress Report: Special treatment for full erase event.
        /// </summary>
        /// <param name="sender">fullEraseText</param>
        /// <param name="elapsedSeconds">seconds elapsed used for percent complete UI reporting</param>
        /// <param name="estimatedTotalSeconds">used in UI report</param>
        public void discFullErase_Update(
        [In, MarshalAs(UnmanagedType.IDispatch)] Object sender, int elapsedSeconds, int estimatedTotalSeconds)
        {
            // Integer percent of the estimate; for example 450 of 1800 seconds gives 25.
            int PercentComplete = ((elapsedSeconds * 100) / estimatedTotalSeconds);

            // Stored on DriveSelected's entry so the display can show seconds as well as percent.
            ODDDrivesTest[DriveSelected].eraseInfo.elapsedSeconds = elapsedSeconds;
            ODDDrivesTest[DriveSelected].eraseInfo.estimatedTotalSeconds = estimatedTotalSeconds;

            bgFullErase.ReportProgress(PercentComplete, DriveSelected);
        }

        /// <summary>
        /// UI Progress Report: standard handling for shorter duration tasks
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="elapsedSeconds"></param>
        /// <param name="estimatedTotalSeconds"></param>
        public void discErase_Update(
        [In, MarshalAs(UnmanagedType.IDispatch)] Object sender, int elapsedSeconds, int estimatedTotalSeconds)
        {
            // Reported through bgRunTest, so bgRunDiags_ProgressChanged books the percent on the
            // subtest named by the drive's TestState, either pre-erase or erase.
            int PercentComplete = ((elapsedSeconds * 100) / estimatedTotalSeconds);

            bgRunTest.ReportProgress(PercentComplete, DriveSelected);
        }


        /// <summary>
        /// bgRunDiags_ProgressChanged 
        /// This event is called from the thread as it updates the UI
        /// Taking the server Percent Complete provided from the Diag Process Stanard Output, 
        /// Manipulate and present timing information as well as overall percent complete
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        public void bgRunDiags_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            // Raised for bgRunTest's progress reports and turns a percent into remaining time. A
            // subtest's remaining time comes either from extrapolating its own progress or from
            // its fixed estimate. The drive's remaining time is the sum over subtests, and its
            // overall percent is elapsed / (elapsed + remaining).
            try
            {
                // e.UserState must be a boxed uint drive index; every ReportProgress call in this
                // class passes one.
                uint DriveArrayIndex = (uint)e.UserState;
                ODDInfo ODDInfo = ODDDrivesTest[DriveArrayIndex];
                int TestIndex = (int)ODDInfo.TestState;
                int NewTimeReamaining;

                ODDInfo.Subtests[TestIndex].PercentComplete = e.ProgressPercentage;

                TimeSpan UpdateDoworkTotalTime = DateTime.Now.Subtract(ODDInfo.Subtests[TestIndex].TimeStart);
                TimeSpan ddTotalTime = DateTime.Now.Subtract(ODDInfo.TimeStart);

                // Extrapolation starts once progress is worth trusting: more than 10 s elapsed and
                // above 20%, or at 60% or more, or past half the estimate. The half uses integer
                // division, so an estimate of 0 always qualifies. Example: 20 s at 40% gives 20 ×
                // 100 / 40 − 20 = 30 s left.
                if (UpdateDoworkTotalTime.TotalSeconds > 10 && e.ProgressPercentage > 20 ||
                    e.ProgressPercentage >= 60 ||
                    UpdateDoworkTotalTime.TotalSeconds >= ODDInfo.Subtests[TestIndex].EstTotalTime / 2) //mid-course adjustment
                {
                    int percent = e.ProgressPercentage;
                    if (e.ProgressPercentage == 0)
                    {
                        percent = 1;
                    }
                    NewTimeReamaining = ((int)(UpdateDoworkTotalTime.TotalSeconds * 100.0 / percent)) - (int)(UpdateDoworkTotalTime.TotalSeconds);

                    // Remaining time is held at 1 or more until the subtest reports 100, so the
                    // display does not show 0 early.
                    if (NewTimeReamaining < 1)
                    {
                        NewTimeReamaining = 1;
                    }

                    if (e.ProgressPercentage == 100)
                    {
                        NewTimeReamaining = 0;
                    }

                    ODDInfo.Subtests[TestIndex].TimeRemaining = NewTimeReamaining;
                }
                else
                {
                    // Before that, remaining time counts down from the estimate: an estimate of 62
                    // s after 12 s gives 50.
                    NewTimeReamaining = (ODDInfo.Subtests[TestIndex].EstTotalTime) - ((int)UpdateDoworkTotalTime.TotalSeconds);

                    if (NewTimeReamaining < 1)
                    {
                        NewTimeReamaining = 1;
                    }

                    if (e.ProgressPercentage == 100)
                    {
                        NewTimeReamaining = 0;
                    }

                    ODDInfo.Subtests[TestIndex].TimeRemaining = NewTimeReamaining;
                }

                ODDInfo.TimeRemaining = ODDInfo.SumSubtestTimeRemaining(); //Estimated Time Remaining
                // Example: 30 s into the run with 70 s remaining across subtests gives 30 × 100 /
                // (70 + 30) = 30%.
                ODDInfo.PercentComplete = (int)((ddTotalTime.TotalSeconds * 100.0) / (ODDInfo.TimeRemaining + ddTotalTime.TotalSeconds));
                
                if (WRITE_DEBUG_FILES == true)
                {
                    progressString += string.Format("({0}) PerCompete: {1}%, DriveTimeElapsed: {2}  TimeRemaining: {3}  Subtest_{4}:  {5}%  Time: {6}\r\n"
                                                        , DriveArrayIndex, ODDInfo.PercentComplete, ddTotalTime.TotalSeconds, ODDInfo.TimeRemaining
                                                        , SubProgressNames[TestIndex], ODDInfo.Subtests[TestIndex].PercentComplete, ODDInfo.Subtests[TestIndex].TimeRemaining);
                }
            }
            catch (Exception ex)
            {
                GARRIRAException excep = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
            }
        }

        /// <summary>
        /// Get the number of ODD drives indexed already in the system.
        /// </summary>
        /// <returns>
        /// The number of ODD drives available as of the last detection call.
        /// </returns>
        public uint GetTotalODDDrive()
        {
            // Count from the last FindDrives call; slots at or beyond it in ODDDrivesTest are not
            // from that detection.
            return TotalODDDrives;
        }

        /// <summary>
        /// Obtain ODD drives detail informatiom for a given index.
        /// </summary>
        /// <param name="index"> The index of the drive which is subject to queried.</param>
        /// <returns>
        /// Returns the ODDInfo structure which contains the ODD drive detail data.
        /// </returns>
        public ODDInfo GetODDDriveInfo(int index)
        {
            // No range check: an index of 4 or more throws, and an index at or above
            // TotalODDDrives may return null or an entry from an earlier detection.
            return ODDDrivesTest[index];
        }

        public uint TotalODDDrives;


        /// <summary>
        /// Mainly used for output and UI in storage units
        /// </summary>
        /// <param name="size">CD disc size</param>
        /// <returns>some string in bytes, KB, etc</returns>
        public string MakeStorageString(UInt64 size)
        {
            // Divides by 1024 until the value is 1000 or less, then prints about three significant
            // digits. Values of 100 and up show whole units, 10 to 99 get one decimal digit, and
            // below 10 get two digits from the remainder. Example: 1,500,000 bytes gives 1 MB with
            // remainder 451,424, and 451424 × 100 / 1048576 = 43, so "1.43 MB".
            UInt64 tmp;
            UInt64 power = 1;
            string[] type = { "By", "KB", "MB", "GB", "TB", "PB", "EB", "ZB", "YB" };
            const UInt64 divider = 1024;

            tmp = size;
            int i = 0;
            int len = type.Length;
            // The loop stops at 1000, not 1024, so sizes from 1001 to 1023 show as a fraction of
            // the next unit: 1010 bytes gives "0.98 KB".
            while (tmp > 1000 && i < len)
            {
                power *= divider;
                tmp = size / power;
                i++;
            }

            if (i == len)
                return "";

            if (tmp >= 100)
                return string.Format("{0} {1}", tmp, type[i]);
            else if (tmp >= 10)
            {
                UInt64 remain = ((size % power * 10) / power);
                return string.Format("{0}.{1} {2}", tmp, remain, type[i]);
            }
            else
            {
                UInt64 remain = ((size % power * 100) / power);
                return string.Format("{0}.{1} {2}", tmp, remain, type[i]);
            }
        }

        /// <summary>
        /// Resets the Drive Error flags and clears the ODD's time values in case it may be necessary UserControl_Loaded
        /// </summary>
        public void TestInit()
        {
            // Clears the result and media flags of the DriveSelected entry and bTestHasRun.
            // DriveSelected must already index a filled slot, since its starting value is outside
            // the array. Subtests and the drive identity are left as they are.
            ODDDrivesTest[DriveSelected].bDriveError = false;
            ODDDrivesTest[DriveSelected].bDriveWarning = false;

            ODDDrivesTest[DriveSelected].bEraseError = false;

            ODDDrivesTest[DriveSelected].bReadError = false;
            ODDDrivesTest[DriveSelected].bReadWarning = false;

            ODDDrivesTest[DriveSelected].bRunTest = false;

            ODDDrivesTest[DriveSelected].bWriteError = false;
            ODDDrivesTest[DriveSelected].bWriteWarning = false;

            ODDDrivesTest[DriveSelected].eraseErrorCode = 0;
            ODDDrivesTest[DriveSelected].EstTotalTime = 0;

            ODDDrivesTest[DriveSelected].isMediaBlank = false;
            ODDDrivesTest[DriveSelected].isMediaLoaded = false;
            ODDDrivesTest[DriveSelected].isMediaWriteOnce = false;
            ODDDrivesTest[DriveSelected].isMediaWriteSupported = false;

            ODDDrivesTest[DriveSelected].LastAccessibleSectorAdd = 0;

            ODDDrivesTest[DriveSelected].MediaType = IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_INVALID;

            ODDDrivesTest[DriveSelected].PercentComplete = 0;

            ODDDrivesTest[DriveSelected].readErrorIndex = 0;
            ODDDrivesTest[DriveSelected].readErrorWarningCode = 0;

            ODDDrivesTest[DriveSelected].TestState = ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED;
            ODDDrivesTest[DriveSelected].TimeRemaining = 0;

            ODDDrivesTest[DriveSelected].writeErrorWarningCode = 0;

            bTestHasRun = false;
        }

        /// <summary>
        /// Selects the tests based on disc type
        /// </summary>
        public void TestEnableInit(ODDInfo ODDInfo)
        { 
            // Rewrites SubtestEnable, an instance array indexed by ODD_PROGRESS_TYPES whose
            // choices persist between runs. Blank writable media get the write test, plus the
            // erase when rewritable. Loaded non-blank media get the three read tests, or the
            // write, erase and pre-erase path when ODDInfo.bPreEraseDone is set. No media disables
            // subtests 2 to 7, and blank media that is not writable leaves the flags unchanged.
            if (ODDDrivesTest[DriveSelected].isMediaLoaded == true)
            {
                // Loaded state was read from DriveSelected's entry but the other flags come from
                // the ODDInfo argument, so both must be the same drive.
                if (ODDInfo.isMediaBlank == true)
                {
                    if (ODDInfo.isMediaWriteSupported == true)
                    {
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC] = true;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_PRE_ERASE] = false;

                        if (ODDInfo.isMediaWriteOnce == false)
                        {
                            SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE] = true;
                        }
                        else
                        {
                            SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE] = false;
                        } //else
                    } //if (ODDInfo.isMediaWriteSupported == true)
                } //if(isMediaBlank == true)
                else
                {
                    if (ODDInfo.bPreEraseDone == true)
                    {
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC] = true;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE] = true;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_PRE_ERASE] = true;

                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ] = false;
                    }
                    else
                    {
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE] = false;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_PRE_ERASE] = false;

                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] = true;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END] = true;
                        SubtestEnable[(int)ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ] = true;
                    }//else
                } //else of (ODDDrivesTest[DriveSelected].isMediaBlank == true)

            }
            else
            {
                // Covers SEQ_READ_BEGIN (2) through PRE_ERASE (7); NOT_STARTED, PRETEST and
                // COMPLETE stay as they were.
                for (ODD_PROGRESS_TYPES i = ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN; i < ODD_PROGRESS_TYPES.ODD_PROGRESS_COMPLETE; i++)
                {
                    SubtestEnable[(uint)i] = false;
                }
            }//else if (ODDDrivesTest[DriveSelected].isMediaLoaded == true)
        } //TestEnableInit

        /// <summary>
        /// Determines true or false if the drive is ready.
        /// </summary>
        public bool IsTestGoingToRun()
        {
            // Same top-level decision as TestEnableInit: media loaded, and either not blank or
            // writable. The answer is also stored in bRunTest, which TestInit clears.
            bool isTestGood = false;
            
            if (ODDDrivesTest[DriveSelected].isMediaLoaded == true)
            {
                if (ODDDrivesTest[DriveSelected].isMediaBlank == true)
                {
                    if (ODDDrivesTest[DriveSelected].isMediaWriteSupported == true)
                    {
                        isTestGood = true;
                    }
                    else // it is not write-type media 
                    {
                        isTestGood = false;
                    }
                }
                else // it is write-type but not blank, so we can do some tests!
                {
                    isTestGood = true;
                }
            }
            else  //media is not loaded, so no tests
            {
                isTestGood = false;
            }
                
            ODDDrivesTest[DriveSelected].bRunTest = isTestGood;

            return isTestGood;
        }

        /// <summary>
        /// Generating appropriate test parameters
        /// </summary>
        public void GenerateTestParameter()
        {
            // Turns DriveSelected's LastAccessibleSectorAdd into LBA ranges, random coverage and
            // time estimates for the enabled read subtests, then recomputes the drive's total
            // estimate. Disabled subtests keep whatever range they had from before.
            int ArrayIndex; 
            ODDInfo ODDInfo = ODDDrivesTest[DriveSelected];
            long LastAccessibleSectorAdd = ODDInfo.LastAccessibleSectorAdd;
            // bQuick is a local set to false, so the full-length branch below is the one taken.
            bool bQuick = false;

            ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN); //Used for the Beginning of the disc
            if (SubtestEnable[ArrayIndex] == true)
            {
                ODDInfo.Subtests[ArrayIndex].StartLBA = 0;

                if (bQuick == true)
                {
                    if (LastAccessibleSectorAdd < SEQVER_LEN_BEGIN_QUICK_BLOCK)
                    {
                        ODDInfo.Subtests[ArrayIndex].EndLBA = LastAccessibleSectorAdd;
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = (int)((LastAccessibleSectorAdd * SEQVER_TIME_PER_2MB) / SEQVER_LEN_BEGIN_QUICK_BLOCK) + SEQVER_TIME_SETUP;

                        if (ODDInfo.Subtests[ArrayIndex].TimeRemaining < 1)
                        {
                            ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining = 1;
                        }
                    }
                    else
                    {
                        ODDInfo.Subtests[ArrayIndex].EndLBA = SEQVER_LEN_BEGIN_QUICK_BLOCK;
                    }
                }
                else
                {
                    // Discs shorter than the 20479-block window are read to their last sector.
                    // Example: last sector 10000 gives EndLBA 10000 and 10000 × 15 / 20479 = 7 s.
                    // EstTotalTime keeps the 62 s from InitEstimatedTime unless the result is
                    // below 1, when both become 1.
                    if (LastAccessibleSectorAdd < SEQVER_LEN_BEGIN_FULL_BLOCK)
                    {
                        ODDInfo.Subtests[ArrayIndex].EndLBA = LastAccessibleSectorAdd;
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = (int)((LastAccessibleSectorAdd * SEQVER_TIME_PER_10MB) / SEQVER_LEN_BEGIN_FULL_BLOCK);

                        if (ODDInfo.Subtests[ArrayIndex].TimeRemaining < 1)
                        {
                            ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining = 1;
                        }
                    }
                    else
                    {
                        ODDInfo.Subtests[ArrayIndex].EndLBA = SEQVER_LEN_BEGIN_FULL_BLOCK;
                    }
                }
            }

            ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END); //Used for the last block at the end of the disc
            if (SubtestEnable[ArrayIndex] == true)
            {
                // Examples: last sector 50000 gives the range 49488 to 50000, and at or above the
                // cap the range is 159488 to 160000. With 512 or fewer sectors the read runs from
                // 0 to the last sector.
                if (LastAccessibleSectorAdd >= ODDDIAG_MAX_LBA)
                {
                    ODDInfo.Subtests[ArrayIndex].EndLBA = ODDDIAG_MAX_LBA;
                    ODDInfo.Subtests[ArrayIndex].StartLBA = (ODDDIAG_MAX_LBA - SEQVER_LEN_READ_END_BLOCKS);
                }
                else if (LastAccessibleSectorAdd > SEQVER_LEN_READ_END_BLOCKS)
                {
                    ODDInfo.Subtests[ArrayIndex].StartLBA = (LastAccessibleSectorAdd - SEQVER_LEN_READ_END_BLOCKS);
                    ODDInfo.Subtests[ArrayIndex].EndLBA = LastAccessibleSectorAdd;
                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].StartLBA = 0;
                    ODDInfo.Subtests[ArrayIndex].EndLBA = LastAccessibleSectorAdd;
                }
            }

            ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ); //used for the middle of the disc
            if (SubtestEnable[ArrayIndex] == true)
            {
                long AREA_TO_COVER = (RANDOMTEST_MAX_TIME * BLOCKS_PER_20MB) / RANDOMTEST_TIME_PER_20MB_ONEPERCENT;  //Mathematically = 28160
                long Range = LastAccessibleSectorAdd;

                // Range is capped at ODDDIAG_MAX_LBA; a last sector of 300000 gives Range 160000.
                if (LastAccessibleSectorAdd >= ODDDIAG_MAX_LBA)
                {
                    Range = ODDDIAG_MAX_LBA;
                }

                // Integer division: a Range of 20000 gives 1%, and 10000 gives 2%. Anything above
                // 28160 gives 0, which takes the windowed branch below.
                ODDInfo.Subtests[ArrayIndex].RandomTestPercentage = (int)(AREA_TO_COVER / Range);

                if (ODDInfo.Subtests[ArrayIndex].RandomTestPercentage >= 100)
                {
                    ODDInfo.Subtests[ArrayIndex].RandomTestPercentage = 100;
                }

                if (ODDInfo.Subtests[ArrayIndex].RandomTestPercentage >= 1)
                {
                    ODDInfo.Subtests[ArrayIndex].StartLBA = 0;
                    ODDInfo.Subtests[ArrayIndex].EndLBA = Range;
                    // Coverage of the whole range: Range 20000 at 1% gives 1 × 8 × 20000 / 10240 =
                    // 15, plus 2 seconds of seek allowance, so 17 s.
                    ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining = ((int)((ODDInfo.Subtests[ArrayIndex].RandomTestPercentage * RANDOMTEST_TIME_PER_20MB_ONEPERCENT * Range) / BLOCKS_PER_20MB) + AVERAGE_SEEK_TIME);
                }
                else
                {
                    Random randomTime = new Random();
                    // Large discs get one contiguous window of AREA_TO_COVER blocks at a random
                    // start. Example: Range 50000 puts the start between 1 and 21840, and the
                    // estimate is fixed at RANDOMTEST_MAX_TOTAL_TIME.
                    ODDInfo.Subtests[ArrayIndex].StartLBA = (long)(randomTime.NextDouble() * (Range - AREA_TO_COVER) + 1);
                    ODDInfo.Subtests[ArrayIndex].EndLBA = ODDInfo.Subtests[ArrayIndex].StartLBA + AREA_TO_COVER - 1;
                    ODDInfo.Subtests[ArrayIndex].RandomTestPercentage = 1;    //Post adjusted values to micro-adjust if we are at min or max

                    ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining = RANDOMTEST_MAX_TOTAL_TIME;
                }
            }

            //Final Estimate Time
            ODDInfo.EstTotalTime = ODDInfo.TimeRemaining = ODDDrivesTest[DriveSelected].SumSubtestTimeRemaining();
        }


        /// <summary>
        /// Init the individual Sub tests Estimated Time and Stack 
        /// </summary>
        /// <param name="driveArrayIndex"></param>
        /// <param name="bQuick"></param>
        internal void InitEstimatedTime(uint driveArrayIndex, bool bQuick)
        {
            // Resets each subtest's result fields and sets its starting estimate from the enabled
            // flags and media type, summing them into the drive's TimeRemaining and EstTotalTime.
            // Example with only the read tests in full mode: 2 + 15 × 4 = 62 for the opening read
            // and 2 for the end read. The random read stays 0 until GenerateTestParameter, so the
            // total is 64.
            try
            {
                progressString = "";
                ODDInfo ODDInfo = ODDDrivesTest[driveArrayIndex];

                int totalTimeEstimated = 0;
                int ArrayIndex = 0;
                
                /*Pretest */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_PRETEST);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 100;

                ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;

                /*NOT STARTED */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_NOT_STARTED);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 100;

                ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;


                /*Erase uding ERASE time */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_ERASE);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                // Erase time depends on MediaType from GetMediaInfo: 150 s for the CD-RW and
                // DVD-RW kinds, 3 s for the DVD+RW kinds, and 150 s for anything else.
                if (SubtestEnable[ArrayIndex] == true)
                {
                    if ((ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_REWRITABLE) ||
                        (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE) ||
                        (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL))
                    {
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_DASH_RW_TIME;
                    }
                    else if ((ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW) ||
                             (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL))
                    {
                        //This erase command only "marks" the disc as blank, it does not actually erase it
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_PLUS_RW_TIME;
                    }
                    else
                    {
                        //Use DVD-RW Erase time as this is the longest erase time of all types
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_DASH_RW_TIME;
                    }


                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;


                /*Sequential READ test at beginning of media */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                if (SubtestEnable[ArrayIndex] == true)
                {
                    // bQuick true gives 2 + 3 × 5 = 17 s; bgRunDiags_DoWork passes false, which
                    // gives 62 s.
                    if (bQuick == true)
                    {
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = SEQVER_TIME_SETUP + (SEQVER_TIME_PER_2MB * SEQVER_LEN_BEGIN_QUICK_2MB);
                    }
                    else
                    {
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = SEQVER_TIME_SETUP + (SEQVER_TIME_PER_10MB * SEQVER_LEN_BEGIN_FULL_10MB);
                    }

                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;

                /*Sequential READ test at end of media */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_END);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                if (SubtestEnable[ArrayIndex] == true)
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = SEQVER_TIME_READ_END;
                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;


                /*Random READ test */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_RANDOM_READ);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                if (SubtestEnable[ArrayIndex] == true)
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0; //set later in GenerateTestParameter
                }
                else
                {

                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;



                /*Optical WRC test */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_OPTICAL_WRC);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                if (SubtestEnable[ArrayIndex] == true)
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_WRC_TEST_TIME;
                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;


                /*Pre-erase test */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_PRE_ERASE);

                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].bTimeout = false;

                if (SubtestEnable[ArrayIndex] == true)
                {
                    if ((ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_CD_REWRITABLE) ||
                       (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE) ||
                       (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL))
                    {
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_DASH_RW_TIME;
                    }
                    else if ((ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW) ||
                             (ODDInfo.MediaType == IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL))
                    {
                        //This erase command only "marks" the disc as blank, it does not actually erase it
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_PLUS_RW_TIME;
                    }
                    else
                    {
                        //Use DVD-RW Erase time as this is the longest erase time of all types
                        ODDInfo.Subtests[ArrayIndex].TimeRemaining = OPTICAL_ERASE_DASH_RW_TIME;
                    }
                }
                else
                {
                    ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                }
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;

                /*Complete */
                ArrayIndex = ((int)ODD_PROGRESS_TYPES.ODD_PROGRESS_MAX - 1);
                // ODD_PROGRESS_MAX − 1 is index 8, ODD_PROGRESS_COMPLETE; its bTimeout is not
                // reset here, nor that of NOT_STARTED or PRETEST.
                ODDInfo.Subtests[ArrayIndex].bReportableError = false;
                ODDInfo.Subtests[ArrayIndex].bReportableWarning = false;
                ODDInfo.Subtests[ArrayIndex].ErrorCode = ODDDIAG_TEST_PASS;
                ODDInfo.Subtests[ArrayIndex].PercentComplete = 0;
                ODDInfo.Subtests[ArrayIndex].TimeRemaining = 0;
                ODDInfo.Subtests[ArrayIndex].EstTotalTime = ODDInfo.Subtests[ArrayIndex].TimeRemaining;
                totalTimeEstimated += ODDInfo.Subtests[ArrayIndex].TimeRemaining;


                ODDInfo.TimeRemaining = ODDInfo.EstTotalTime = totalTimeEstimated;
                ODDInfo.PercentComplete = 0;

                ODDInfo.bDriveError = false;
                ODDInfo.bDriveWarning = false;
            }
            catch (Exception ex)
            {
                GARRIRAException excep = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
            }
        }

        /// <summary>
        /// check if ODD is installed
        /// </summary>
        /// <returns></returns>
        public bool FindDrives()
        {
            // Enumerates IMAPI2 recorders, skipping any that fail to initialize or have no mounted
            // volume, and stores new ODDInfo objects for the first four from slot 0.
            // TotalODDDrives is reset to 0 first, and slots beyond the new count keep their
            // earlier objects. Returns false if IMAPI2 reports an unsupported environment or
            // anything throws; the count reached so far is kept.
            try
            {
                string strDrive;
                string driveLetter;

                TotalODDDrives = 0;

                MsftDiscMaster2 discMaster = new MsftDiscMaster2Class();
                if (!discMaster.IsSupportedEnvironment)
                    return false;

                //for multiple drives limited to 4 max
                foreach (string uniqueID in discMaster)
                {
                    MsftDiscRecorder2 discRecorder = new MsftDiscRecorder2Class();  //createinstance needs to be done after gettting the list

                    try
                    {
                        discRecorder.InitializeDiscRecorder(uniqueID);
                    }
                    catch (Exception ex)
                    {
                        GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                        continue;
                    }

                    // A recorder without a volume path has no drive letter to test, so it is skipped.
                    if (discRecorder.VolumePathNames.Length == 0)
                        continue;
                    // Only the first volume path is used.
                    strDrive = ((string)discRecorder.VolumePathNames.GetValue(0));
                    // The volume path is cut to its first two characters, for example "D:".
                    driveLetter = strDrive.Remove(2);

                    // Recorders after the fourth are still enumerated and released but not stored.
                    if (TotalODDDrives < 4)
                    {
                        ODDDrivesTest[TotalODDDrives] = new ODDInfo();

                        ODDDrivesTest[TotalODDDrives].FirmwareVersion = discRecorder.ProductRevision;
                        ODDDrivesTest[TotalODDDrives].DriveLetter = driveLetter;
                        // Model joins the vendor ID, trimmed of spaces, with the product ID.
                        ODDDrivesTest[TotalODDDrives].Model = discRecorder.VendorId.Trim(' ') + " " + discRecorder.ProductId;

                        ODDDrivesTest[TotalODDDrives].UniqueID = uniqueID;

                        ++TotalODDDrives;
                    }
                    if (discRecorder != null)
                        Marshal.ReleaseComObject(discRecorder);
                }

                if (discMaster != null)
                    Marshal.ReleaseComObject(discMaster);
            }
            catch
            {
                return false;  
            }

            return true;
        }

        /// <summary>
        /// Handle MS ERROR Display
        /// </summary>
        public void RunWindowsODDTroubleshooter()
        {
            // Starts the Windows troubleshooter msdt.exe with the DVD diagnostic through the shell
            // and blocks the calling thread until it closes. A failed start is ignored, and the
            // Process object is closed either way.
            Process proc = new Process();
            proc.EnableRaisingEvents = false;
            // UseShellExecute does not expand environment variables in the working directory, so
            // they are expanded here.
            proc.StartInfo.WorkingDirectory = Environment.ExpandEnvironmentVariables("%systemroot%\\system32\\");
            proc.StartInfo.FileName = "msdt.exe";
            proc.StartInfo.Arguments += "-id WindowsMediaPlayerDVDDiagnostic";
            proc.StartInfo.CreateNoWindow = true;
            proc.StartInfo.UseShellExecute = true;
            proc.StartInfo.RedirectStandardOutput = false;
    
            try
            {
                proc.Start();
                proc.WaitForExit();
            }
            catch
            {
                // No troubleshooter could be started; the caller goes on to the drive selection.
            }
            proc.Close();
        }

        /// <summary>
        /// Launches an external assistance program with "/L GetAssist" and does not wait for it. On
        /// 64-bit systems it is taken from the 32-bit Program Files folder, otherwise from Program
        /// Files. Failures are swallowed.
        /// </summary>
        public void RunGARRIRAGetAssistance()
        {
            try
            {
                string progPath;

                if (IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Is64BitSystem)
                {
                    progPath = System.Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                }
                else
                {
                    progPath = System.Environment.GetEnvironmentVariable("ProgramFiles");
                }

                Process proc = new Process();
                proc.EnableRaisingEvents = false;
                proc.StartInfo.WorkingDirectory = progPath + @"\MellaDor\IXVEVO Support Framework";
                proc.StartInfo.FileName = progPath + @"\MellaDor\IXVEVO Support Framework\GARRIRA.exe";
                proc.StartInfo.Arguments = "/L GetAssist";
                proc.StartInfo.CreateNoWindow = false;
                proc.StartInfo.UseShellExecute = false;
                proc.Start();
            }
            catch
            {
                var temp = (csSettings)Application.Current.Properties["csSettings"];
            }

        }

        /// <summary>
        /// checks that odd-diags.exe reports the expected version
        /// </summary>
        /// <returns></returns>
        internal bool bVisionVersionCheck()
        {
            // Runs odd-diags.exe -version=true and reads its output until the first line whose
            // first space-separated word is "Version:", then compares that whole line with
            // ODD_DIAGS_VERSION. If the output ends first, ReadLine returns null, Split throws and
            // the method returns false. The process gets up to 10 seconds to exit before it is
            // killed.
            bool bReturn = false;
            bool bComplete = true;
            StreamReader RunCmdOut;
            string line;
            string[] lineArgs;

            try
            {
                bReturn = false;
                Process proc = new Process();
                proc.EnableRaisingEvents = false;
                proc.StartInfo.WorkingDirectory = WORKING_DIR;  
                proc.StartInfo.FileName = Path.Combine(ODD_DIAGS_DIR, "odd-diags.exe");
                proc.StartInfo.Arguments += "-version=true";
                proc.StartInfo.CreateNoWindow = true;
                proc.StartInfo.UseShellExecute = false;
                proc.StartInfo.RedirectStandardOutput = true;

                proc.Start();

                RunCmdOut = proc.StandardOutput;

                line = "";
                bComplete = true;

                while (bComplete == true)  //simple version parsing
                {
                    line = RunCmdOut.ReadLine();
                    lineArgs = line.Split(' ');
                    switch (lineArgs[0])
                    {
                        case "Version:":
                            bReturn = (line == ODD_DIAGS_VERSION);
                            bComplete = false;
                            break;
                        default: //do nothing
                            break;
                    } //switch
                } //while

                proc.WaitForExit(10000);
                if (proc.HasExited == false)
                {
                    proc.Kill();
                }

                return bReturn;
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        ///   Executes the odd diags program with the argument, replaces the command-line 
        ///   delivery with a Standard Output event monitoring string
        /// </summary>
        /// <param name="driveArrayIndex">drive unique id</param>
        /// <param name="bQuick">previous pswitch for versions older than 3.1.x; hardcoded for 3.16</param>
        /// <param name="cmdLineArgs">let's not hardcode this if we can avoid it</param>
        /// <param name="seqType">pushed the subtestname onto here</param>
        /// <returns></returns>
        internal uint ODDDiagsTest(uint driveArrayIndex, bool bQuick, string cmdLineArgs, ODD_PROGRESS_TYPES seqType)
        {
            // Runs one odd-diags.exe subtest with "-debug=true" put in front of the arguments and
            // reads its output line by line until "EndOfTest". Progress lines become
            // ReportProgress calls on bgRunTest, failure lines set the subtest's ErrorCode and the
            // return value, and pass lines clear the subtest fields. Returns ODDDIAG_TEST_PASS,
            // the parsed failure code, START_PROCESS_ERROR, PROCESS_TERMINATED or
            // UNKNOWN_EXCEPTION.
            StreamWriter outFile = null;
            Timer procTimeout = null;
            uint errorCode;
            int SubtestArrayIndex;

            try
            {
                ODDInfo ODDInfo = ODDDrivesTest[driveArrayIndex];
                errorCode = ODDDIAG_TEST_PASS;
                SubtestArrayIndex = (int)seqType;

                if (WRITE_DEBUG_FILES == true)
                {
                    string DateTimeString = DateTime.Now.ToString("yyyMMddTHHmmss");
                    string debugFilename = WORKING_DIR + string.Format(@"\odd-diags-output{0}.txt", DateTimeString);
                    outFile = new StreamWriter(debugFilename);
                    outFile.WriteLine("odd-diags.exe output");
                }
                Directory.CreateDirectory(WORKING_DIR);  //  working directory is required by odd_diags.exe

                Process proc = new Process();
                try
                {
                    proc.EnableRaisingEvents = false;
                    proc.StartInfo.WorkingDirectory = WORKING_DIR; 
                    proc.StartInfo.FileName = Path.Combine(ODD_DIAGS_DIR, "odd-diags.exe");
                    proc.StartInfo.Arguments += string.Format("-debug=true {0}", cmdLineArgs);
                    proc.StartInfo.CreateNoWindow = true;
                    proc.StartInfo.UseShellExecute = false;
                    proc.StartInfo.RedirectStandardOutput = true;
                    proc.Start();
                }
                catch
                {
                    // A failed start, for example a missing executable, returns here before the
                    // timeout timer exists.
                    errorCode = START_PROCESS_ERROR;
                    return errorCode;
                }

                #region Start Time Out and check for changing the output
                // One-shot timer due after SubtestTimeOutSeconds × 2000 ms, twice the table value
                // in seconds. The opening read's 300 gives 600,000 ms, and the end read's 20 gives
                // 40 s. A period of 0 means it fires once. ODDDiagTimeoutHandler then kills the
                // process, which ends the output stream read below.
                procTimeout = new Timer(new TimerCallback(ODDDiagTimeoutHandler), proc, SubtestTimeOutSeconds[(int)seqType] * 2000, 0);

                try
                {
                    StreamReader RunCmdOut = null;
                    // In simulation mode the file is tried under Program Files first and then
                    // under Program Files (x86); the process started above still runs.
                    if (TEST_DEBUG_FILES == true)
                    {
                        //  Hardcodded read from DEBUG files
                        if (System.IO.File.Exists((System.Environment.GetEnvironmentVariable("ProgramFiles")
                            + @"\MellaDor\IXVEVO Support Framework\Resources\BranoFen\" + App.simulateFile))
                           || System.IO.File.Exists((System.Environment.GetEnvironmentVariable("ProgramFiles(x86)")
                            + @"\MellaDor\IXVEVO Support Framework\Resources\BranoFen\" + App.simulateFile)))
                        {
                            try
                            {
                                RunCmdOut = new StreamReader(System.Environment.GetEnvironmentVariable("ProgramFiles") + @"\MellaDor\IXVEVO Support Framework\Resources\BranoFen\" + App.simulateFile);
                            }
                            catch
                            {
                                RunCmdOut = new StreamReader(System.Environment.GetEnvironmentVariable("ProgramFiles(x86)") + @"\MellaDor\IXVEVO Support Framework\Resources\BranoFen\" + App.simulateFile);
                            }

                        }
                        else //but if the file does not exist, do the normal thing
                        {
                            RunCmdOut = proc.StandardOutput;
                        }
                    }
                    else
                    {
                        RunCmdOut = proc.StandardOutput;
                    }

                    string line = "";
                    bool bComplete = true;
                    // The subtest starts out as a failure until the output shows otherwise. A run
                    // that reaches EndOfTest without a pass line keeps bReportableError true with
                    // ErrorCode 0, while the return value stays ODDDIAG_TEST_PASS.
                    ODDInfo.Subtests[SubtestArrayIndex].bReportableError = true;
                    ODDInfo.Subtests[SubtestArrayIndex].ErrorCode = 0;
                    while (bComplete == true)
                    {
                        // ReadLine returns null once the stream ends, for example after the
                        // timeout kill. Split then throws, and the catch returns
                        // PROCESS_TERMINATED.
                        line = RunCmdOut.ReadLine();
                        if (WRITE_DEBUG_FILES == true)
                        {
                            outFile.WriteLine(line);
                        }
                        string[] lineArgs;
                        lineArgs = line.Split(' ');
                        switch (lineArgs[0])
                        {
                            case "LogMessage":
                                // A pass line has exactly five space-separated words beginning
                                // "LogMessage Subtests Test passed". The second form, "Subtests 3"
                                // followed by a pair of double quotes, is accepted as a pass too.
                                if ((lineArgs.Length == 5) && ((lineArgs[1] == "Subtests") && (lineArgs[2] == "Test") && (lineArgs[3] == "passed")))
                                {
                                    ODDInfo.Subtests[SubtestArrayIndex].ErrorCode = 0;
                                    ODDInfo.Subtests[SubtestArrayIndex].bReportableError = false;
                                }
                                else if ((lineArgs.Length == 5) && ((lineArgs[1] == "Subtests") && (lineArgs[2] == "3") && (lineArgs[3] == @"""""")))
                                {
                                    ODDInfo.Subtests[SubtestArrayIndex].ErrorCode = 0;
                                    ODDInfo.Subtests[SubtestArrayIndex].bReportableError = false;
                                }
                                break;
                            case "EndOfTest":
                                bComplete = false;
                                bgRunTest.ReportProgress(100, driveArrayIndex);  //update the UI with the test progress
                                break;
                            case "UpdatePercentage":
                                // The second word must be an integer; a non-numeric value throws
                                // and ends the subtest as PROCESS_TERMINATED.
                                bgRunTest.ReportProgress(Convert.ToInt32(lineArgs[1]), driveArrayIndex);  //update the UI with the test progress
                                break;
                            case "TestFailed":
                            case "ReportFailure":
                                ODDInfo.Subtests[SubtestArrayIndex].bReportableError = true;
                                // The code after the keyword goes to both the subtest and the
                                // return value, and a later failure line replaces an earlier one.
                                // A later pass line clears only the subtest fields, not the return
                                // value.
                                ODDInfo.Subtests[SubtestArrayIndex].ErrorCode = Convert.ToUInt32(lineArgs[1]);
                                errorCode = ODDInfo.Subtests[SubtestArrayIndex].ErrorCode; //Return this - NOT PASS
                                break;
                        }//switch
                    }//while

                }//try
                catch (Exception ex)
                {
                    GARRIRAException excep = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
                    if (WRITE_DEBUG_FILES == true)
                    {
                        outFile.WriteLine("Process terminated");
                        outFile.Flush();
                        outFile.Close();
                    }
                    errorCode = PROCESS_TERMINATED;
                    return errorCode;
                }
                finally
                {
                    // The timer is disposed as soon as reading stops, before WaitForExit, so the
                    // wait below has no time limit.
                    if (procTimeout != null)
                    {
                        procTimeout.Dispose();
                        procTimeout = null;
                    }
                }
                if (TEST_DEBUG_FILES == false)
                {
                    // Skipped in simulation mode, where the output came from a file.
                    proc.WaitForExit();
                }
                if (WRITE_DEBUG_FILES == true)
                {
                    outFile.WriteLine("Last Line");
                    outFile.Flush();
                    outFile.Close();
                }
                #endregion
                return errorCode;
            }
            catch
            {
                if (procTimeout != null)
                {
                    procTimeout.Dispose();
                    procTimeout = null;
                }
                errorCode = UNKNOWN_EXCEPTION;
                return errorCode;
            }
        }

        /// <summary>
        /// simple timeout handler
        /// </summary>
        /// <param name="data"></param>
        internal void ODDDiagTimeoutHandler(object data)
        {
            // Runs on a thread-pool thread. It marks the current subtest of DriveSelected as timed
            // out, kills the process passed as timer state, and reports 100 so the display
            // finishes the subtest. bTimeout is set before Kill, so it stays set even if Kill
            // throws on a process that has already exited.
            try
            {
                Process proc = (Process)data;

                ODDDrivesTest[DriveSelected].Subtests[(int)ODDDrivesTest[DriveSelected].TestState].bTimeout = true;
                proc.Kill();


                bgRunTest.ReportProgress(100, DriveSelected);  //update the UI with the test progress
            }
            catch (Exception ex)
            {
                GARRIRAException Err = new GARRIRAException(GARRIRAException.SeverityLevel.MINOR, GARRIRAException.ExceptionType.HANDLED, ex);
            }
        }

        /// <summary>
        /// Reads the current Autoplay setting, returns true or false
        /// </summary>
        public static bool GetAutoplayConfiguration()
        {
            // Records in the static fields whether the per-user DisableAutoplay value exists and,
            // if so, what it holds, so RestoreAutoplaySetting can undo DisableAutoplay.
            // CreateSubKey opens the key or creates it if absent. Returns false on any failure,
            // including a stored value that is not a DWORD, since the int cast then throws.
            RegistryKey rKey = null;
            Object rObj = null;

            try
            {
                rKey = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\AutoplayHandlers");

            }
            catch
            {
                return false;
            }

            try
            {
                rObj = rKey.GetValue("DisableAutoplay");
                if (rObj == null)
                {
                    isAutoplayKeyAvailable = false;
                }
                else
                {
                    isAutoplayKeyAvailable = true;
                    disableAutoplayValue = (int)(rObj);
                }

            }
            catch
            {
                if (rKey != null)
                    rKey.Close();
                return false;
            }

            if (rKey != null)
                rKey.Close();

            return true;

        }


        /// <summary>
        /// Writes DisableAutoplay = 1 as a DWORD under the current user's AutoplayHandlers key.
        /// GetAutoplayConfiguration must run first, or RestoreAutoplaySetting will delete the value
        /// instead of restoring it.
        /// </summary>
        public static bool DisableAutoplay()
        {
            RegistryKey rKey = null;

            try
            {
                rKey = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\AutoplayHandlers");

            }
            catch
            {
                return false;
            }

            try
            {
                rKey.SetValue("DisableAutoplay", 0x00000001, RegistryValueKind.DWord);
            }
            catch
            {
                if (rKey != null)
                    rKey.Close();
                return false;
            }

            if (rKey != null)
                rKey.Close();

            return true;
        }

        /// <summary>
        /// Undoes DisableAutoplay from the snapshot: a value that did not exist before is deleted,
        /// otherwise the saved number is written back. DeleteValue throws when the value is
        /// missing, so restoring an absent value a second time returns false.
        /// </summary>
        public static bool RestoreAutoplaySetting()
        {
            RegistryKey rKey = null;

            try
            {
                rKey = Registry.CurrentUser.CreateSubKey(@"Software\Microsoft\Windows\CurrentVersion\Explorer\AutoplayHandlers");

            }
            catch
            {
                return false;
            }


            if (isAutoplayKeyAvailable == false)
            {
                try
                {
                    rKey.DeleteValue("DisableAutoplay");
                }
                catch
                {
                    if (rKey != null)
                        rKey.Close();
                    return false;
                }
            }
            else
            {
                try
                {
                    rKey.SetValue("DisableAutoplay", disableAutoplayValue, RegistryValueKind.DWord);
                }
                catch
                {
                    if (rKey != null)
                        rKey.Close();
                    return false;
                }
            }

            if (rKey != null)
                rKey.Close();

            return true;
        }

    }
}
