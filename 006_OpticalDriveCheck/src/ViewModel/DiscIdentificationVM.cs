/*
 * Drives the disc identification page: a background loop polls the selected drive once per second
 * and rebuilds five lines of text and the Next, Erase and Get Assistance button states whenever
 * the media state changes, while a one-shot 45-second timer marks detection as timed out if no
 * disc appears. Drive data comes from the csODDDiags object kept in
 * Application.Current.Properties, which the exit handler in MainWindowVM also reads. Back, Next
 * and Erase each set bExit to end the loop and dispose the timer before leaving. A static error
 * counter spans visits and unlocks Get Assistance after repeated failures.
 */
using System;
using System.Timers;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using OpticalDriveCheck.View.Controls;
using OpticalDriveCheck.Model;
using IXVEVO.SupportFramework.Localization;
using OpticalDriveCheck.View.Overlays;
using System.Threading;
using Timer = System.Timers.Timer;

namespace OpticalDriveCheck.ViewModel
{
    public class DiscIdentificationVM : ViewModelBase
    {
        /// <summary>
        /// Buttons start hidden; the loop's first pass sets them from the detected media.
        /// </summary>
        Visibility getassistvisibility = Visibility.Hidden;
        Visibility nextvisibility = Visibility.Hidden;
        Visibility erasevisibility = Visibility.Hidden;
        /// <summary>
        /// Null when no timer is running; the elapsed handler and the button handlers null it after
        /// disposing, which their null checks rely on.
        /// </summary>
        Timer detectionTimer;
        /// <summary>
        /// True until the loop's first pass, which forces a display refresh so the page gets text
        /// even when nothing has changed yet.
        /// </summary>
        bool bFirstEntry = true;
              
        /// <summary>
        /// Both objects must already be stored in the application properties; a missing entry
        /// leaves the field null and the constructor's first access to testDiag throws.
        /// </summary>
        csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
        csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];

        /// <summary>
        /// Cleared when the disc can't be tested; UpdateTestDisplay then hides Next whatever the
        /// media state.
        /// </summary>
        bool bNextButtonVisible = true;
        public BackgroundWorker bg;
        private String line1;
        private String line2;
        private String line3;
        private String line4;
        private String line5;
        private String getassistmessage;
        private String starttestprompt;
        /// <summary>
        /// Set only by the timer callback; once true it stays true for this instance, so no new
        /// timer is created.
        /// </summary>
        private bool bDetectionTimeOut = false;
        /// <summary>
        /// Set by the Back, Next and Erase handlers and read by the worker loop at the top of each
        /// pass.
        /// </summary>
        private bool bExit = false;
        /// <summary>
        /// Blank state seen at the last refresh, so a loaded disc swapped for one of different
        /// blankness triggers a refresh even if no unload was seen in between.
        /// </summary>
        private bool bMediaBlankLast = false;
        /// <summary>
        /// True only for a non-blank disc on a drive that can write it, when the disc isn't
        /// write-once.
        /// </summary>
        private bool bEraseButtonVisible = false;
        private String description1;
        private String description2;
        private String description3;
        private String description4;
        private String description5;
        /// <summary>
        /// Static, so it carries over between visits to this page: each detection timeout and each
        /// rebuild showing a blank disc the drive can't write adds one, and any testable disc
        /// resets it to zero.
        /// </summary>
        private static int iMediaErrorCnt;

        public ICommand BackCommand
        {
            get;
            set;
        }

        public ICommand NextCommand
        {
            get;
            set;
        }

        public ICommand EraseCommand
        {
            get;
            set;
        }

        public ICommand GetAssistCommand 
        {
            get;
            set;
        }

        public DiscIdentificationVM()
        {
            BackCommand = new RelayCommand(BackHandler);
            NextCommand = new RelayCommand(NextHandler);
            EraseCommand = new RelayCommand(EraseHandler);
            GetAssistCommand = new RelayCommand(GetAssistHandler);
            DiscIdentificationTasks();
        }

        private delegate void UpdateTestDescriptionsAndButton();
        
        /// <summary>
        /// Runs once from the constructor: resets the selected drive's per-visit flags, shows the
        /// detecting message, and starts the timer and the worker only if they aren't already
        /// present.
        /// </summary>
        private void DiscIdentificationTasks()
        {
            // Clearing isMediaLoadedLast makes a disc already in the drive count as a change on
            // the first pass.
            testDiag.ODDDrivesTest[testDiag.DriveSelected].bPreEraseDone = false;
            testDiag.ODDDrivesTest[testDiag.DriveSelected].isMediaLoadedLast = false;
            if (bFirstEntry)
            {
                Line1 = "";
                Line2 = Translations.Instance.GetTranslationFromKey("HPODDCk_MediaDetecting");
                Line3 = "";
                Line4 = "";
                Line5 = "";
            }
            StartTestPrompt = Translations.Instance.GetTranslationFromKey("HPODDCk_STR_StartTest");
            // A timer is created only when none exists and no timeout has occurred, so a later
            // call can't restart the 45-second window.
            if (!bDetectionTimeOut && detectionTimer == null)
            {
                testDiag.ODDDrivesTest[testDiag.DriveSelected].bMediaDetectionTimeout = false;
                bDetectionTimeOut = false;
                detectionTimer = new Timer();
                // One-shot: with AutoReset false, Elapsed fires once, 45000 ms (45 s) after Start.
                detectionTimer.AutoReset = false;
                detectionTimer.Interval = 45000;
                detectionTimer.Elapsed += new ElapsedEventHandler(detectionTimer_Elapsed);
                detectionTimer.Start();
            }
            // The worker is started once per instance; after bExit ends its loop it isn't
            // restarted here.
            if (bg == null)
            {
                bg = new BackgroundWorker();
                bg.DoWork += new DoWorkEventHandler(bg_DoWork);
                bg.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bg_RunWorkerCompleted);
                bg.RunWorkerAsync();
            }
        }

        /// <summary>
        /// Runs on a worker thread until Back, Next or Erase sets bExit. Property setters called from here
        /// raise change notifications off the UI thread.
        /// </summary>
        private void bg_DoWork(object sender, DoWorkEventArgs e)
        {
            csODDDiags.ODDInfo testDrive = testDiag.ODDDrivesTest[testDiag.DriveSelected];
            while (!bExit)
            {
                // Refreshes isMediaLoaded; media details are fetched only when a disc is present.
                testDrive.IsMediaLoaded();
                
                if (testDrive.isMediaLoaded)
                {
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bMediaDetectionTimeout = false;
                    testDrive.GetMediaInfo();
                }
                else if (bDetectionTimeOut)
                {
                    // Stays true while the timer has fired and no disc is loaded; since it is part
                    // of the refresh test below, the display is rebuilt on every pass while it
                    // holds.
                    testDiag.ODDDrivesTest[testDiag.DriveSelected].bMediaDetectionTimeout = true;
                }


                // Refresh when the loaded state flips, the blank state differs from the last
                // refresh, a timeout is flagged, or on the first pass; e.g. inserting a disc gives
                // isMediaLoaded true against isMediaLoadedLast false, so text and buttons are
                // rebuilt once and the Last values then match.
                if ((testDrive.isMediaLoaded != testDrive.isMediaLoadedLast) || testDiag.ODDDrivesTest[testDiag.DriveSelected].bMediaDetectionTimeout || bFirstEntry ||
                    bMediaBlankLast != testDrive.isMediaBlank)
                {
                    // Descriptions are built first and then copied to the bound properties, so one
                    // consistent set is shown.
                    GenerateDisplayStringAccordingToMedia();
                    UpdateTestDisplay();

                    // The Last values change only after a refresh, which stops the same state from
                    // refreshing again a second later.
                    testDrive.isMediaLoadedLast = testDrive.isMediaLoaded;
                    if (bFirstEntry)
                        bFirstEntry = false;
                    bMediaBlankLast = testDrive.isMediaBlank;
                }

                // Polls once per second, so bExit is noticed up to about a second after a button
                // sets it.
                Thread.Sleep(1000);
            }
        }

        private void bg_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {            
        }

        /// <summary>
        /// Copies the five descriptions to Line1 to Line5 and derives button visibility: Next
        /// follows media presence unless bNextButtonVisible is false, and Erase follows
        /// bEraseButtonVisible.
        /// </summary>
        private void UpdateTestDisplay()
        {
            Line1 = description1;
            Line2 = description2;
            Line3 = description3;
            Line4 = description4;
            Line5 = description5;
            
            if (testDiag.ODDDrivesTest[testDiag.DriveSelected].isMediaLoaded)
                NextVisibility = Visibility.Visible;
            else
                NextVisibility = Visibility.Hidden;


            // Get Assistance is hidden on each refresh and shown only by the strike check below.
            GetAssistVisibility = Visibility.Hidden;
            if (bEraseButtonVisible)
            {
                EraseVisibility = Visibility.Visible;
                StartTestPrompt = Translations.Instance.GetTranslationFromKey("HPODDCk_strReadOnlyTesting");
            }
            else
            {
                EraseVisibility = Visibility.Hidden;
            }

            if (!bNextButtonVisible)
            {
                NextVisibility = Visibility.Hidden;
                if (iMediaErrorCnt >= csODDDiags.STRIKE_COUNT) // Give Get Assistance button.
                {
                    GetAssistVisibility = Visibility.Visible;
                }
            }
        }

        /// <summary>
        /// Fills description1 to description5 and the two button flags from the current media,
        /// starting each call from empty strings, Erase hidden and Next allowed; the three cases
        /// are disc loaded, detection timed out, and still detecting.
        /// </summary>
        private void GenerateDisplayStringAccordingToMedia()
        {
            csODDDiags.ODDInfo testDrive = testDiag.ODDDrivesTest[testDiag.DriveSelected];
            description1 = "";
            description2 = "";
            description3 = "";
            description4 = "";
            description5 = "";
            bEraseButtonVisible = false;
            bNextButtonVisible = true;

            if (testDrive.isMediaLoaded)
            {
                // Built from the current-disc label, the blank or non-blank label and the
                // translated profile name; the profile part is empty when
                // GetProfileTypeIndexString returns an empty key for the media type.
                description1 = String.Format("{0}: {1} {2}",
                    Translations.Instance.GetTranslationFromKey("HPODDCk_CurrentDiscString"),
                    (testDrive.isMediaBlank ? Translations.Instance.GetTranslationFromKey("GLB_Blank") : Translations.Instance.GetTranslationFromKey("GLB_Non_Blank")),
                    (testDrive.GetProfileTypeIndexString(testDrive.GetMediaType()) != string.Empty ? Translations.Instance.GetTranslationFromKey(testDrive.GetProfileTypeIndexString(testDrive.GetMediaType())) : string.Empty));

                if (testDrive.isMediaBlank)
                {
                    // A blank disc the drive can write is tested by writing; a write-once disc
                    // adds a warning line.
                    if (testDrive.isMediaWriteSupported)
                    {
                        description2 = Translations.Instance.GetTranslationFromKey("TestWillBePerformedWrite"); 

                        if (testDrive.isMediaWriteOnce)
                        {
                            description3 = Translations.Instance.GetTranslationFromKey("HPODDCk_WriteOnceWarning");
                        }
                        else
                        {
                            switch (testDrive.MediaType)
                            {
                                case IMAPI2.Interop.IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_REWRITABLE:
                                case IMAPI2.Interop.IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_DASH_RW_SEQUENTIAL:
                                case IMAPI2.Interop.IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW:
                                case IMAPI2.Interop.IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_DVD_PLUS_RW_DUAL:
                                case IMAPI2.Interop.IMAPI_PROFILE_TYPE.IMAPI_PROFILE_TYPE_BD_REWRITABLE:
                                    if (bEraseButtonVisible)
                                    {
                                        description3 = Translations.Instance.GetTranslationFromKey("HPODDCk_strQuickErase1");
                                        description4 = Translations.Instance.GetTranslationFromKey("HPODDCk_strQuickErase2");
                                    }
                                    break;
                            }
                        }
                        // A testable blank disc clears the strike count.
                        iMediaErrorCnt = 0;
                    }
                    else
                    {
                        description2 = String.Format("{0} {1} {2}", Translations.Instance.GetTranslationFromKey("HPODDCk_MessageBlankDisc"), Translations.Instance.GetTranslationFromKey("HPODDCk_MessageNoSupport"),
                            Translations.Instance.GetTranslationFromKey("HPODDCk_MessageBlankDiscOnNonWriteSupportedDrive"));
                        // A blank disc the drive can't write can't be tested: Next is hidden and a
                        // strike is added each time this state is rebuilt.
                        bNextButtonVisible = false;
                        iMediaErrorCnt++;
                    }
                }
                else
                {
                    description2 = Translations.Instance.GetTranslationFromKey("HPODDCk_TestWillBePerformedRead");
                    // Non-blank discs are read-tested; a rewritable disc on a drive that can write
                    // also gets the Erase option and its prompt.
                    if (testDrive.isMediaWriteSupported && !testDrive.isMediaWriteOnce) // Erase is not supported on write once discs
                    {
                        description3 = Translations.Instance.GetTranslationFromKey("HPODDCk_NonBlankRWMediaOnWriteSupportedDrivePrompt");
                        bEraseButtonVisible = true;
                    }
                    iMediaErrorCnt = 0;
                }
            }
            else if (bDetectionTimeOut)
            {
                // After the timeout with no disc, five lines of timeout text replace the detecting
                // message and Next stays hidden.
                description1 = Translations.Instance.GetTranslationFromKey("HPODDCk_strDiscIDTimeout1");
                description2 = Translations.Instance.GetTranslationFromKey("HPODDCk_strDiscIDTimeout2");
                description3 = Translations.Instance.GetTranslationFromKey("HPODDCk_strDiscIDTimeout3");
                description4 = Translations.Instance.GetTranslationFromKey("HPODDCk_strDiscIDTimeout4");
                description5 = Translations.Instance.GetTranslationFromKey("HPODDCk_strDiscIDTimeout5");
                bNextButtonVisible = false;

            }
            else
            {
                // No disc yet and no timeout: only the detecting message is shown, on the same
                // line the constructor used.
                description2 = Translations.Instance.GetTranslationFromKey("HPODDCk_MediaDetecting");
            }
        }

        /// <summary>
        /// Runs on a thread-pool thread when the timer fires: marks the timeout for the worker
        /// loop, adds one strike and disposes the timer; any error while disposing is ignored.
        /// </summary>
        private void detectionTimer_Elapsed(object sender, EventArgs e)
        {
            bDetectionTimeOut = true;
            iMediaErrorCnt++;
            try
            {
                if (detectionTimer != null)
                {
                    detectionTimer.Stop();
                    detectionTimer.Close();
                    detectionTimer = null;
                }
            }
            catch { }
        }

        private void BackHandler(Object sender)
        {
            // The page is left: its polling loop and timer stop; the next visit starts its own.
            bExit = true;
            try
            {
                if (detectionTimer != null)
                {
                    detectionTimer.Stop();
                    detectionTimer.Close();
                    detectionTimer = null;
                }
            }
            catch { }
            Navigator.NavigateToUserControl(new DiscInsert(),true);
        }

        /// <summary>
        /// Stops the loop and timer, then picks the next page from whether a test can run and the
        /// kind of disc.
        /// </summary>
        private void NextHandler(Object sender)
        {
            bExit = true;
            Thread.Sleep(50);

            try
            {
                if (detectionTimer != null)
                {
                    detectionTimer.Stop();
                    detectionTimer.Close();
                    detectionTimer = null;
                }
            }
            catch { }

            if (testDiag.IsTestGoingToRun())
            {
                csODDDiags.ODDInfo testDrive = testDiag.ODDDrivesTest[testDiag.DriveSelected];
                // A blank write-once disc first goes to the warning overlay for confirmation;
                // other discs go straight to Testing.
                if (testDrive.isMediaWriteOnce && testDrive.isMediaBlank)
                {
                    // The warning overlay reads testType, as in EraseHandler, to know it is
                    // confirming a write.
                    Application.Current.Properties["testType"] = "write";
                    Navigator.SetOverlayContent(new WarningOverlay());
                    Navigator.SetOverlayVisibility(true);
                }
                else
                {
                    Navigator.NavigateToUserControl(new Testing(),true);
                }
            }
            else
            {
                // No test can run: the unknown flag is stored for the Results page.
                Application.Current.Properties["unknown"] = true;
                Navigator.NavigateToUserControl(new Results(),true);
            }
        }

        private void EraseHandler(Object sender)
        {
            // The warning overlay reads testType to decide which destructive operation it is
            // confirming.
            Application.Current.Properties["testType"] = "erase";
            // As for Next, the polling loop and timer stop before the erase test; the warning's No
            // shows this page again with a new loop.
            bExit = true;
            try
            {
                if (detectionTimer != null)
                {
                    detectionTimer.Stop();
                    detectionTimer.Close();
                    detectionTimer = null;
                }
            }
            catch { }
            Navigator.SetOverlayContent(new WarningOverlay());
            Navigator.SetOverlayVisibility(true);
        }

        private void GetAssistHandler(Object sender)
        {
            // Reached only via the Get Assistance button, which is shown once the strike count
            // reaches csODDDiags.STRIKE_COUNT.
            testDiag.RunGARRIRAGetAssistance();
        }

        #region Properties -----------------------
        /// <summary>
        /// Each setter notifies the view; UpdateTestDisplay sets all five on every refresh, even
        /// when a value hasn't changed.
        /// </summary>
        public String Line1
        {
            get { return line1; }
            set {
                line1 = value;
                OnPropertyChanged("Line1"); }
        }

        public String Line2
        {
            get { return line2; }
            set {
                line2 = value;
                OnPropertyChanged("Line2"); }
        }

        public String Line3
        {
            get { return line3; }
            set {
                line3 = value;
                OnPropertyChanged("Line3"); }
        }

        public String Line4
        {
            get { return line4; }
            set {
                line4 = value;
                OnPropertyChanged("Line4");
            }
        }

        public String Line5
        {
            get { return line5; }
            set {
                line5 = value;
                OnPropertyChanged("Line5");
            }
        }

        public String GetAssistMessage
        {
            get { return getassistmessage; }
            set {
                getassistmessage = value;
                OnPropertyChanged("GetAssistMessage");
            }
        }

        public String StartTestPrompt
        {
            get { return starttestprompt; }
            set {
                starttestprompt = value;
                OnPropertyChanged("StartTestPrompt");
            }
        }

        /// <summary>
        /// Set together by UpdateTestDisplay on each refresh; each setter notifies even when the
        /// value is unchanged.
        /// </summary>
        public Visibility GetAssistVisibility {
            get {
                return getassistvisibility;
            }
            set {
                getassistvisibility = value;
                OnPropertyChanged("GetAssistVisibility");
            }
        }

        public Visibility NextVisibility {
            get {
                return nextvisibility;
            }
            set {
                nextvisibility = value;
                OnPropertyChanged("NextVisibility");
            }
        }

        public Visibility EraseVisibility
        {
            get
            {
                return erasevisibility;
            }
            set
            {
                erasevisibility = value;
                OnPropertyChanged("EraseVisibility");
            }
        }

        #endregion
    }
}
