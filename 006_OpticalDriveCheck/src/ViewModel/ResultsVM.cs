/*
 * Builds the results screen for the optical drive that the shared diagnostics object marks as
 * selected, and sends the user to help content for whatever failed. The constructor wires five
 * commands, loads localized status words, then calls ResultsTasks once. ResultsTasks reduces the
 * selected drive's per-subtest outcomes into read, write and erase error and warning flags and
 * codes, stores them back on the drive record, and sets the bound status text, result key and
 * button visibilities from them. Each action handler later reads the stored code for its area to
 * choose a topic id for the solution viewer, and in debug mode it also cycles through a fixed code
 * list on each click. Settings, diagnostics data and the debug and unknown flags all come from
 * Application.Current.Properties, and a static failure counter persists across instances.
 */
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.View.Controls;
using System;
using System.Windows;
using System.Windows.Input;
using DiagFramework = IXVEVO.SupportFramework.Common;
namespace OpticalDriveCheck.ViewModel
{
    /// <summary>
    /// View model for the results page; all of its state is computed once, in the constructor, from
    /// the shared diagnostics object.
    /// </summary>
    class ResultsVM : ViewModelBase
    {

        /// <summary>
        /// Field initializers run before this body, so HCSettings, testDiag and bDebugMode are
        /// already read from the application properties when ResultsTasks runs.
        /// </summary>
        public ResultsVM()
        {
            RefreshButtonCommand = new RelayCommand(RefreshButtonCommandHandler);
            GetAssistCommand = new RelayCommand(GetAssistHandler);
            EraseActionCommand = new RelayCommand(EraseActionHandler);
            ReadActionCommand = new RelayCommand(ReadActionHandler);
            WriteActionCommand = new RelayCommand(WriteActionHandler);
            // These four localized strings must be loaded before ResultsTasks, which assigns them
            // to the status and per-area texts; assigned later, they would be null at that point.
            strOK = Translations.Instance.GetTranslationFromKey("GLB_Acknowledgment");
            strActionNeeded = Translations.Instance.GetTranslationFromKey("GLB_ActionNeeded");
            strSkipped = Translations.Instance.GetTranslationFromKey("GLB_Skipped");
            strUnknown = Translations.Instance.GetTranslationFromKey("STATUS_UNKNOWN");
            // Runs the whole evaluation once per instance, so a fresh ResultsVM is needed to
            // reflect new test results.
            ResultsTasks();
        }
        #region Properties

        public ICommand GetAssistCommand { get; set; }
        public ICommand EraseActionCommand { get; set; }
        public ICommand ReadActionCommand { get; set; }
        public ICommand WriteActionCommand { get; set; }
        public ICommand RefreshButtonCommand { get; set; }
        /// <summary>
        /// Cast from an application property; if the key holds another type the cast throws, and if
        /// it is missing this field is null and the handlers fail when they use it.
        /// </summary>
        private OpticalDriveCheck.Model.csSettings HCSettings = (OpticalDriveCheck.Model.csSettings)Application.Current.Properties["csSettings"];
        /// <summary>
        /// Shared diagnostics object whose DriveSelected index picks the drive record read and
        /// updated here; every access goes through ODDDrivesTest[DriveSelected].
        /// </summary>
        private OpticalDriveCheck.Model.csODDDiags testDiag = ((OpticalDriveCheck.Model.csODDDiags)Application.Current.Properties["ODDDiags"]);
        /// <summary>
        /// Action buttons start Hidden and are shown only by ResultsTasks when the matching area
        /// has an error or warning outside debug mode.
        /// </summary>
        private Visibility eraseactionvisibility = Visibility.Hidden;
        private Visibility readactionvisibility = Visibility.Hidden;
        private Visibility writeactionvisibility = Visibility.Hidden;
        private Visibility getassistvisibility = Visibility.Hidden;

        public string EraseText
        {
            get { return erasetext; }
            set { erasetext = value; OnPropertyChanged("EraseText"); }
        }
        public string ReadText
        {
            get { return readtext; }
            set { readtext = value; OnPropertyChanged("ReadText"); }
        }
        public string WriteText
        {
            get { return writetext; }
            set { writetext = value; OnPropertyChanged("WriteText"); }
        }
        public string GetAssistMessage
        {
            get { return getassistmessage; }
            set { getassistmessage = value; OnPropertyChanged("GetAssistMessage"); }
        }
        public string DriveDescText
        {
            get { return drivedesctext; }
            set { drivedesctext = value; OnPropertyChanged("DriveDescText"); }
        }
        /// <summary>
        /// Result key for the view; ResultsTasks sets it to one of "fail", "ok" or "unknown".
        /// </summary>
        public string DriveResultView
        {
            get { return driveresultview; }
            set { driveresultview = value; OnPropertyChanged("DriveResultView"); }
        }
        public string DriveStatusText
        {
            get { return drivestatustext; }
            set { drivestatustext = value; OnPropertyChanged("DriveStatusText"); }
        }
        /// <summary>
        /// Setters raise OnPropertyChanged with the literal property name, so renaming a property
        /// also means changing that string, or the binding stops updating.
        /// </summary>
        public Visibility EraseSkipVisibility
        {
            get { return eraseskipvisibility; }
            set { eraseskipvisibility = value; OnPropertyChanged("EraseSkipVisibility"); }
        }
        public Visibility EraseActionVisibility
        {
            get { return eraseactionvisibility; }
            set { eraseactionvisibility = value; OnPropertyChanged("EraseActionVisibility"); }
        }
        public Visibility ReadSkipVisibility
        {
            get { return readskipvisibility; }
            set { readskipvisibility = value; OnPropertyChanged("ReadSkipVisibility"); }
        }
        public Visibility ReadActionVisibility
        {
            get { return readactionvisibility; }
            set { readactionvisibility = value; OnPropertyChanged("ReadActionVisibility"); }
        }
        public Visibility WriteSkipVisibility
        {
            get { return writeskipvisibility; }
            set { writeskipvisibility = value; OnPropertyChanged("WriteSkipVisibility"); }
        }
        public Visibility WriteActionVisibility
        {
            get { return writeactionvisibility; }
            set { writeactionvisibility = value; OnPropertyChanged("WriteActionVisibility"); }
        }
        public Visibility GetAssistVisibility
        {
            get { return getassistvisibility; }
            set { getassistvisibility = value; OnPropertyChanged("GetAssistVisibility"); }
        }
        #endregion
        #region String properties
        private string drivedesctext;
        private string driveresultview;
        private string drivestatustext;
        private string getassistmessage;
        private string erasetext;
        private string readtext;
        private string writetext;
        /// <summary>
        /// These skip visibilities are not initialized, so they take the enum default, which is
        /// Visibility.Visible, while the action visibilities above start Hidden.
        /// </summary>
        private Visibility eraseskipvisibility;
        private Visibility readskipvisibility;
        private Visibility writeskipvisibility;
        private readonly string strOK;
        private readonly string strActionNeeded;
        private readonly string strSkipped;
        private readonly string strUnknown;

        /// <summary>
        /// Positions in the per-handler debug code arrays; each advances by one per click and wraps
        /// to 0 once it reaches the array length.
        /// </summary>
        private uint dbgReadErrorIndex = 0;
        private uint dbgWriteErrorIndex = 0;
        private uint dbgEraseErrorIndex = 0;
        /// <summary>
        /// Reset to false at the start of result evaluation, and every branch that sets the status
        /// tests it before the error and warning checks.
        /// </summary>
        private bool bForcePass = false;
        /// <summary>
        /// Unboxing cast; a missing "DebugMode" entry makes the unboxing of null throw while the
        /// instance is being created.
        /// </summary>
        private bool bDebugMode = ((bool)Application.Current.Properties["DebugMode"]);
        private bool bActionNeeded = false;
        /// <summary>
        /// Static, so it counts across ResultsVM instances for the life of the process; it is reset
        /// to 0 only by a passing result.
        /// </summary>
        private static int iTestErrorCnt = 0;
        #endregion

        /// <summary>
        /// Computes the read, write and erase outcome of the selected drive, stores the flags and
        /// codes on the drive record for the action handlers, then sets status text, result key and
        /// row visibilities.
        /// </summary>
        private void ResultsTasks()
        {
            GetAssistMessage = Translations.Instance.GetTranslationFromKey("DalteTro_strMSODDTroubleshooterBtnMsg");
            // Loop variable for the read scan; it starts at SEQ_READ_BEGIN and relies on the
            // enum's numeric order.
            OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES i = OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN;
            // Joins the drive letter, a backslash, a space and the model, e.g. a letter "E:" and
            // model M give "E:\ M".
            DriveDescText = testDiag.ODDDrivesTest[testDiag.DriveSelected].DriveLetter + "\\" + " " + testDiag.ODDDrivesTest[testDiag.DriveSelected].Model;
            // The flags live on the shared drive record and the read flags are accumulated with
            // |=, so they are cleared first; otherwise a flag from an earlier evaluation would
            // carry into this one.
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError   = false;
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning = false;
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError  = false;
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning= false;
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError  = false;
            // Outcomes are evaluated only for a completed test; any other state shows the OK text
            // with an "unknown" result key.
            if (testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState == OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_COMPLETE)
            {
                // Walks every enum value from SEQ_READ_BEGIN through VERIFY_INIT inclusive;
                // SubtestEnable and Subtests are indexed by the cast value, so both must be long
                // enough for VERIFY_INIT.
                for (; i <= OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_VERIFY_INIT; i++)
                {
                    if (testDiag.SubtestEnable[(int)i])
                    {
                        // Disabled subtests are skipped entirely, so their Subtests entries never
                        // affect the read flags.
                        testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError |= (testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)i].bReportableError);
                        testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning |= (testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)i].bReportableWarning);
                        // The first enabled subtest that sets either flag ends the scan, and its
                        // ErrorCode and index are what the read handler later uses; an error is
                        // checked before a warning for that same subtest.
                        if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError)
                        {
                            testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)i].ErrorCode;
                            testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorIndex = (uint)i;
                            break;
                        }
                        else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning)
                        {
                            testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)i].ErrorCode;
                            testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorIndex = (uint)i;
                            break;
                        }
                    }
                }
                // Write and erase each come from a single subtest and are assigned directly rather
                // than OR-ed.
                if (testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_WRITE])
                {
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError  = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_WRITE].bReportableError;
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning= testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_WRITE].bReportableWarning;
                    if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError || testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning)
                    {
                        // The code is stored only when a flag is set; the write handler consults
                        // it only when a flag is set or in debug mode.
                        testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_WRITE].ErrorCode;
                    }
                }
                if (testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_ERASE])
                {
                    // Erase has no warning flag, only an error flag and code.
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError  = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_ERASE].bReportableError;
                    if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError)
                    {
                        testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode = testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_ERASE].ErrorCode;
                    }
                }
                // Cleared here, so both branches below that test it take their first arm.
                bForcePass = false;
                // Any error in read, write or erase takes precedence over warnings when choosing
                // the overall status.
                if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError  ||
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError   ||
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError)
                {
                    if (bForcePass == false)
                    {
                        DriveStatusText = strActionNeeded;
                        DriveResultView = "fail";
                        // The count rises before the check, so starting from 0 the third failing
                        // result (1, 2, 3) shows the assistance button.
                        iTestErrorCnt ++;
                        if(iTestErrorCnt >= 3)
                        {
                            // This branch reads the message through Translations, while the
                            // warning branch below uses HCSettings.getResourceTranslation with the
                            // same key.
                            GetAssistMessage = Translations.Instance.GetTranslationFromKey("DalteTro_strClickToGetAssistance");
                            GetAssistVisibility = Visibility.Visible;
                            bActionNeeded = true;
                        }
                    }
                    else
                    {
                        DriveStatusText = strOK;
                        DriveResultView = "ok";
                        GetAssistVisibility = Visibility.Hidden;
                        bActionNeeded = false;
                        iTestErrorCnt = 0;
                    }
                }
                else if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning || testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning)
                {
                    if (bForcePass == false)
                    {
                        DriveStatusText = strActionNeeded;
                        DriveResultView = "unknown";
                        // Here the check comes before the increment: from 0, three warning results
                        // raise the count to 3 and the fourth shows the assistance button; the
                        // count never goes above 3 on this path.
                        if(iTestErrorCnt >= 3)
                        {
                            GetAssistMessage = HCSettings.getResourceTranslation("DalteTro_strClickToGetAssistance");
                            GetAssistVisibility = Visibility.Visible;
                            bActionNeeded = true;
                        }
                        else
                        {
                            iTestErrorCnt ++;
                        }
                    }
                    else
                    {
                        DriveStatusText = strOK;
                        DriveResultView = "ok";
                        GetAssistVisibility = Visibility.Collapsed;
                        bActionNeeded = false;
                        iTestErrorCnt = 0;
                    }
                }
                else
                {
                    // A clean result clears the shared failure count, so a later failure starts
                    // counting from 1 again.
                    DriveStatusText = strOK;
                    DriveResultView = "ok";
                    GetAssistVisibility = Visibility.Collapsed;
                    bActionNeeded = false;
                    iTestErrorCnt = 0;
                }
            }
            else
            {
                // The test did not complete: the status reads OK but the result key is "unknown",
                // and iTestErrorCnt is left as it was.
                DriveStatusText = strOK;
                DriveResultView = "unknown";
                GetAssistVisibility = Visibility.Hidden;
                bActionNeeded = false;
            }
            // The per-area rows are set only outside debug mode; in debug mode the action buttons
            // keep their initial Hidden state and the three area texts are not set here.
            if (bDebugMode == false)
            {
                if (testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState == OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_COMPLETE)
                {
                    // The read row counts as run if any of these three read subtests is enabled;
                    // otherwise it shows the skipped text.
                    if (testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_BEGIN] ||
                        testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_READ_MID]   ||
                        testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_VERIFY_INIT])
                    {
                        // For an error or a warning alike, the action button replaces the skip
                        // element; the read text is not set on this path.
                        if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError)
                        {
                            if (bForcePass == false)
                            {
                                ReadActionVisibility = Visibility.Visible;
                                ReadSkipVisibility = Visibility.Hidden;
                            }
                        }
                        else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning)
                        {
                            if (bForcePass == false)
                            {
                                ReadActionVisibility = Visibility.Visible;
                                ReadSkipVisibility = Visibility.Hidden;
                            }
                        }
                        else
                        {
                            // OK text appears only when the read subtests ran with neither an
                            // error nor a warning flag.
                            ReadText = strOK;
                        }
                    }
                    else
                    {
                        ReadText = strSkipped;
                    }
                    // Same rule for the write row, driven by the single SEQ_WRITE subtest.
                    if (testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_WRITE])
                    {
                        if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError)
                        {
                            if (bForcePass == false)
                            {
                                WriteActionVisibility = Visibility.Visible;
                                WriteSkipVisibility = Visibility.Hidden;
                            }
                        }
                        else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning)
                        {
                            if (bForcePass == false)
                            {
                                WriteActionVisibility = Visibility.Visible;
                                WriteSkipVisibility = Visibility.Hidden;
                            }
                        }
                        else
                        {
                            WriteText = strOK;
                        }
                    }
                    else
                    {
                        WriteText = strSkipped;
                    }
                    // The erase row checks only the error flag, since erase records no warning.
                    if (testDiag.SubtestEnable[(int)OpticalDriveCheck.Model.csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_SEQ_ERASE])
                    {
                        if (testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError)
                        {
                            if (bForcePass == false)
                            {
                                EraseActionVisibility = Visibility.Visible;
                                EraseSkipVisibility = Visibility.Hidden;
                            }
                        }
                        else
                        {
                            EraseText = strOK;
                        }
                    }
                    else
                    {
                        EraseText = strSkipped;
                    }
                }
            }
            // Unboxing cast that throws if "unknown" is missing; when true it overrides everything
            // above, including debug mode, marking all three areas skipped and the drive unknown.
            if((bool)Application.Current.Properties["unknown"])
            {
                DriveResultView = "unknown";
                DriveStatusText = strUnknown;
                EraseText = strSkipped;
                WriteText = strSkipped;
                ReadText = strSkipped;
            }
        }
        /// <summary>
        /// Navigates to a newly created Selection control on every click.
        /// </summary>
        public void RefreshButtonCommandHandler(object sender)
        {
            Navigator.NavigateToUserControl(new Selection());
        }
        /// <summary>
        /// Hands assistance entirely to the diagnostics object; nothing here checks whether the
        /// button was visible.
        /// </summary>
        public void GetAssistHandler(object sender)
        {
            testDiag.RunGARRIRAGetAssistance();
        }
        /// <summary>
        /// Picks an erase solution topic from the stored erase code, or in debug mode also from the
        /// next debug code, and launches the solution viewer with it and the MAML folder under the
        /// app path.
        /// </summary>
        public void EraseActionHandler(object sender)
        {
            // The debug list has ten entries; clicks 1 to 10 use indices 0 to 9, and the eleventh
            // click wraps back to index 0.
            uint[] erasuredebug = {OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED, 3232367359, 3232367109, 3232367106, 3232367107, 3232367118, 3232367113, 3232368905, 2158627078, 0};
            // Outside debug mode this stays 0, so the branch is chosen from the stored erase code.
            uint usErrorCode = 0;
            if (bDebugMode == true)
            {
                // Checked before reading, so the index is brought back into range before the array
                // access.
                if (dbgEraseErrorIndex >= erasuredebug.GetLength(0))
                {
                    dbgEraseErrorIndex = 0;
                }
                usErrorCode = erasuredebug[dbgEraseErrorIndex];
                dbgEraseErrorIndex ++;
            }
            // Without an erase error and outside debug mode, the click does nothing.
            if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bEraseError || bDebugMode == true)
            {
                    // Branches are tested top to bottom and each matches on the stored code or the
                    // debug code, so a stored code matching an earlier branch wins over the debug
                    // code.
                    if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED || usErrorCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead01", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367359 || usErrorCode == 3232367359)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase02", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367109 || usErrorCode == 3232367109)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase03", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367106 || usErrorCode == 3232367106)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase04", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367107 || usErrorCode == 3232367107)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase05", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367118 || usErrorCode == 3232367118)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase06", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232367113 || usErrorCode == 3232367113)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase07", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 3232368905 || usErrorCode == 3232368905)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase08", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].eraseErrorCode == 2158627078 || usErrorCode == 2158627078)
                    {
                        HCSettings.launchSolutionViewer("BranoFenErase09", HCSettings.getAppPath() + "\\MAML");
                    }
                    else 
                    {
                        // Codes not listed above, including the trailing 0 of the debug list
                        // unless the stored code matches, open BranoFenErase10.
                        HCSettings.launchSolutionViewer("BranoFenErase10", HCSettings.getAppPath() + "\\MAML");
                    }
                
            }
        }
        /// <summary>
        /// Same selection scheme as the erase handler, using the read code stored by ResultsTasks,
        /// which may come from a warning as well as an error.
        /// </summary>
        public void ReadActionHandler(object sender)
        {
            // Nine debug entries, so the tenth click wraps to index 0; each listed code maps, in
            // order, to BranoFenRead01 through BranoFenRead08.
            uint[] readdebug = { OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED, 160357, 660403, 990161, 990451, 990452, 990506, 995000, 0 };
            uint usErrorCode = 0;
            if (bDebugMode == true)
            {
                if (dbgReadErrorIndex >= readdebug.GetLength(0))
                {
                    dbgReadErrorIndex = 0;
                }
                usErrorCode = readdebug[dbgReadErrorIndex];
                dbgReadErrorIndex++;
            }
            // A read warning alone is enough to launch a topic, unlike erase, which has only an
            // error flag.
            if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadError || 
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bReadWarning ||
            bDebugMode == true)
            {
                    if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED || usErrorCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead01", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 160357 || usErrorCode == 160357)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead02", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 660403 || usErrorCode == 660403)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead03", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 990161 || usErrorCode == 990161)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead04", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 990451 || usErrorCode == 990451)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead05", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 990452 || usErrorCode == 990452)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead06", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 990506 || usErrorCode == 990506)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead07", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].readErrorWarningCode == 995000 || usErrorCode == 995000)
                    {
                        HCSettings.launchSolutionViewer("BranoFenRead08", HCSettings.getAppPath() + "\\MAML");
                    }
                    else 
                    {
                        // Any other code, including the debug list's 0 unless the stored code
                        // matches, opens BranoFenRead09.
                        HCSettings.launchSolutionViewer("BranoFenRead09", HCSettings.getAppPath() + "\\MAML");
                    }
                
            }
        }
        /// <summary>
        /// Opens a write solution topic from the stored write error-or-warning code, or in debug
        /// mode also from the cycling debug code, using the same top-to-bottom matching as the read
        /// handler.
        /// </summary>
        public void WriteActionHandler(object sender)
        {
            // This is the same cycling scheme with eleven entries. 995145 is not in this list, so
            // debug cycling never reaches BranoFenWrite11.
            uint[] writedebug = { OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED, 160357, 160503, 160604, 501005, 663636, 990161, 990460, 990608, 990609, 0 };
            uint usErrorCode = 0;
            if (bDebugMode == true)
            {
                if (dbgWriteErrorIndex >= writedebug.GetLength(0))
                {
                    dbgWriteErrorIndex = 0;
                }
                usErrorCode = writedebug[dbgWriteErrorIndex];
                dbgWriteErrorIndex++;

            }
            // Either the write error or the write warning flag enables the lookup outside debug
            // mode.
            if(testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteError ||
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bWriteWarning ||
            bDebugMode == true)
            {
                    if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED || usErrorCode == OpticalDriveCheck.Model.csODDDiags.PROCESS_TERMINATED)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite01", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 160357 || usErrorCode == 160357)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite02", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 160604 || usErrorCode == 160604)
                    {
                        // 160604 is tested before 160503 although the debug list holds them the
                        // other way round, so the third debug click (160503) opens BranoFenWrite04
                        // and the fourth (160604) opens BranoFenWrite03.
                        HCSettings.launchSolutionViewer("BranoFenWrite03", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 160503 || usErrorCode == 160503)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite04", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 501005 || usErrorCode == 501005)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite05", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 663636 || usErrorCode == 663636)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite06", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 990161 || usErrorCode == 990161)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite07", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 990460 || usErrorCode == 990460)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite08", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 990608 || usErrorCode == 990608)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite09", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 990609 || usErrorCode == 990609)
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite10", HCSettings.getAppPath() + "\\MAML");
                    }
                    else if (testDiag.ODDDrivesTest[testDiag.DriveSelected].writeErrorWarningCode == 995145 || usErrorCode == 995145)
                    {
                        // Because of the else-if order, each code reaches only its own branch. Any
                        // code not listed, including 0, falls through to BranoFenWrite12.
                        HCSettings.launchSolutionViewer("BranoFenWrite11", HCSettings.getAppPath() + "\\MAML");
                    }
                    else 
                    {
                        HCSettings.launchSolutionViewer("BranoFenWrite12", HCSettings.getAppPath() + "\\MAML");
                    }
            }
        }
    }
}
