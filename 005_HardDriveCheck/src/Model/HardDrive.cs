/*
 * Builds the display state for one physical drive from the shared diagnostics object stored in
 * Application.Current.Properties["HDDDiags"]. The constructor does all the work once. It reads the
 * drive entry at PhysDriveIndex and picks a result view of "fail", "unknown" or "ok". It then
 * fills the description, status, failure and test-result texts from translation keys and decides
 * whether the get-assistance button shows. The properties hand these precomputed values to
 * bindings, and the assistance command launches an external helper program.
 */
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using System.Diagnostics;
using System;
using IXVEVO.SupportFramework;
using System.Windows.Controls;
using IXVEVO.SupportFramework.Localization;

namespace HardDriveCheck.Model
{
    public class HardDrive 
    {
        public ICommand DriveButtonCommand { get; set; }
        public ICommand GetAssistanceCommand { get; set; }
        /// <summary>
        /// Index into testDiag.PhysicalDrives that every lookup in the constructor uses, so it must
        /// lie within that collection's range.
        /// </summary>
        public uint PhysDriveIndex;

        private Visibility getassistancevisibility;
        private Visibility controlvisibility;
        private Visibility gridvisibility;

        private string drivedesctext;
        private string drivestatustext;
        private string testresulttext;

        private string failurelabel;
        private string failurevalue;   
        private string driveresultview;

        /// <summary>
        /// Field initializers run before the constructor body, so the diagnostics object must
        /// already be stored under "HDDDiags" when a HardDrive is created. A missing entry leaves
        /// testDiag null, and the constructor throws on first use.
        /// </summary>
        private csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);
        private Translations trans = new Translations();

        public HardDrive(uint DriveNum)
        {
            string driveLabel;

            PhysDriveIndex = DriveNum;

            DriveButtonCommand = new RelayCommand(
                new Action<object>(DriveButtonCommandHandler));

            GetAssistanceCommand = new RelayCommand(
                new Action<object>(GetAssistanceCommandHandler));

			getassistancevisibility = Visibility.Collapsed;

			int totaldrives;

            totaldrives = (int)testDiag.TotalPhysicalDrives;

            if (totaldrives > 4)
                totaldrives = 4;

            driveLabel = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("STG_Drive");

			// The label loses its last character before formatting. For example, a label "Drive:"
			// with DriveIndex 1 and Model "ABC" gives "Drive 1: ABC". The translation must be
			// non-empty, since Substring with length -1 throws.
			drivedesctext = String.Format("{0} {1}: {2}",driveLabel.Substring(0,driveLabel.Length-1), testDiag.PhysicalDrives[PhysDriveIndex].DriveIndex, testDiag.PhysicalDrives[PhysDriveIndex].Model);

			// Warrantable drives show the warranty ID beside the failure label. Other drives get
			// the test-result label and leave failurevalue null unless the unknown branch below
			// sets it.
			if (testDiag.PhysicalDrives[PhysDriveIndex].bWarrantable)
			{
				failurelabel = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_failure2");
				failurevalue = testDiag.PhysicalDrives[PhysDriveIndex].WarrantyID;
			}
			else
			{
				failurelabel = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_TestResult") + ":";
			}

			// The branches are checked in order, so a warrantable drive with an error shows "fail"
			// even when the run was stopped. An error on a non-warrantable drive gives "unknown"
			// only if the drive is unknown or the run stopped; otherwise it gives "ok".
			if (testDiag.PhysicalDrives[PhysDriveIndex].bDriveError &&
				testDiag.PhysicalDrives[PhysDriveIndex].bWarrantable)
			{
				driveresultview = "fail";
				drivestatustext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_Status") + 
								  " " + IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_ActionNeeded");
			
			}
			else if (testDiag.PhysicalDrives[PhysDriveIndex].bUnknown ||
						  (bool)(Application.Current.Properties["stopped"]))
			{
				driveresultview = "unknown";
				drivestatustext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_Status") +
								  " " + IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("STATUS_UNKNOWN");
				// Overwrites any warranty ID set above, so an unknown warrantable drive shows the
				// unknown text as its failure value.
				failurevalue = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("STATUS_UNKNOWN");
			}
			else
			{
				driveresultview = "ok";
				drivestatustext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_Status") +
								  " " + IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_StatusOK");
			}

            int testindex;
            // testindex selects subtest 2 for the not-run check below. Together with the error
            // checks, the Subtests collection must hold at least indexes 2 through 4.
            testindex = 2;

            // The "stopped" entry is unboxed with a bool cast, so it must hold a bool before any
            // HardDrive is built. A stopped run replaces every subtest result with the
            // cancel-and-refresh text and keeps the assistance button collapsed.
            if ((bool)(Application.Current.Properties["stopped"]))
            {
                testresulttext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_Check_Cancel") + " " +
                                IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_DashboardItemCaption_Refresh");
            }
            else
            {
                // A reportable error in subtest 2, 3 or 4 counts here only for warrantable drives,
                // where it shows the problem text and the assistance button. A non-warrantable
                // drive with such an error goes on to the next checks.
                if ((testDiag.PhysicalDrives[PhysDriveIndex].Subtests[2].bReportableError ||
                    testDiag.PhysicalDrives[PhysDriveIndex].Subtests[3].bReportableError ||
                    testDiag.PhysicalDrives[PhysDriveIndex].Subtests[4].bReportableError) &&
                    testDiag.PhysicalDrives[PhysDriveIndex].bWarrantable)
                {
					testresulttext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("ObvoNo_SmartCheck_pb_detected") + " " +
									 IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("ObvoNo_SmartCheck_description");
					getassistancevisibility = Visibility.Visible;
                }
                else if (testDiag.PhysicalDrives[PhysDriveIndex].Subtests[testindex].ErrorCode == csHddDiags.SUBTEST_NOT_RUN ||
                         testDiag.PhysicalDrives[PhysDriveIndex].bUnknown)
                {
					// Reached when subtest 2 did not run or the drive is unknown. This case also
					// shows the assistance button.
					testresulttext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("ObvoNo_Error");
					getassistancevisibility = Visibility.Visible;     
                }
                else
                {
					testresulttext = IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("ObvoNo_SmartCheck") +
									": " + IXVEVO.SupportFramework.Localization.Translations.Instance.GetTranslationFromKey("GLB_StatusOK");
                }
            }
        }

        /// <summary>
        /// Starts a helper executable from a fixed folder under Program Files, passing "/L
        /// GetAssist" as its arguments. On 64-bit systems the 32-bit Program Files folder is used.
        /// Any failure, such as a missing file, is swallowed and nothing happens.
        /// </summary>
        public void GetAssistanceCommandHandler(object sender)
        {
            string GARRIRA;

            try
            {
                if(IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Is64BitSystem)
                    GARRIRA = Environment.GetEnvironmentVariable("ProgramFiles(x86)");
                else
                    GARRIRA = Environment.GetEnvironmentVariable("ProgramFiles");

                System.Diagnostics.Process p = new System.Diagnostics.Process();
                p.EnableRaisingEvents = false;
                p.StartInfo.WorkingDirectory = GARRIRA + "\\MellaDor\\IXVEVO Support Framework";
                p.StartInfo.FileName = GARRIRA + "\\MellaDor\\IXVEVO Support Framework\\GARRIRA.exe";
                p.StartInfo.Arguments = "/L GetAssist";
                p.StartInfo.CreateNoWindow = false;
                p.StartInfo.UseShellExecute = false;
                p.Start();
                // Dispose releases only this Process component; the started program keeps running
                // on its own.
                p.Dispose();
            }
            catch
            {

            }
        }




        public void DriveButtonCommandHandler(object sender)
        {
            controlvisibility = System.Windows.Visibility.Collapsed;
            gridvisibility = System.Windows.Visibility.Collapsed;
        }

        /// <summary>
        /// These properties are plain field pass-throughs with no change notification. A value set
        /// after a binding has read it does not reach the view until the binding reads again.
        /// </summary>
        public Visibility GetAssistanceVisibility
        {
            get { return getassistancevisibility; }
            set { getassistancevisibility = value; }
        }

        public string TestResultText
        {
            get { return testresulttext; }
            set { testresulttext = value; }
        }

        public string DriveDescText
        {
            get { return drivedesctext; }
            set { drivedesctext = value; }
        }

        public string DriveStatusText
        {
            get { return drivestatustext; }
            set { drivestatustext = value; }
        }

        public string FailureLabel
        {
            get { return failurelabel; }
            set { failurelabel = value; }
        }

        public string FailureValue
        {
            get { return failurevalue; }
            set { failurevalue = value; }
        }

        /// <summary>
        /// Holds "fail", "unknown" or "ok" as chosen by the constructor; any other string can come
        /// only from the setter.
        /// </summary>
        public string DriveResultView
        {
            get { return driveresultview; }
            set { driveresultview = value; }
        }
    }

}
