using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using System;
using System.Windows;
using System.Windows.Input;
using System.Windows.Controls;
using System.ComponentModel;
using System.Diagnostics;
using OpticalDriveCheck.Model;
using OpticalDriveCheck.View.Controls;
using IXVEVO.SupportFramework.Logging;
using System.Threading;
using IXVEVO.SupportFramework.Localization;


namespace OpticalDriveCheck.ViewModel
{
    class TestingVM : ViewModelBase
    {

        #region Private members

        private bool bTestComplete = false;
        // Set by Stop, which shows Results itself. BackgroundWorker clears CancellationPending
        // before it raises RunWorkerCompleted, so the completed handler reads this instead.
        private bool bStopped = false;

        public BackgroundWorker bg;

        #endregion

        #region Public members
        /// <summary>
        /// Gets or sets the StopButtonCommand
        /// </summary>
        public ICommand StopButtonCommand
        {
            get;
            set;
        }
        #endregion

        #region Public members
        csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
        csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];
        #endregion

        #region HL localization abbreviations
        readonly string strAbbrevMinute = "";
        readonly string strAbbrevSecond = "";
        #endregion


        /// <summary>
        /// Initializes a new instance of the ViewModel class.
        /// </summary>
        public TestingVM()
        {
            // The abbreviations are loaded before TestingTasks starts the monitor, which formats
            // text with them.
            StopButtonCommand = new RelayCommand(StopButtonCommandHandler);

            strAbbrevMinute = Translations.Instance.GetTranslationFromKey("GLB_minutes_Abbrev");
            strAbbrevSecond = Translations.Instance.GetTranslationFromKey("GLB_Sec_Abbrev");
            TestingTasks();
        }

        private void TestingTasks()
        {
            //Restore Autoplay
            csODDDiags.RestoreAutoplaySetting();
            // A stop or skip of an earlier run must not mark this run's results as unknown.
            Application.Current.Properties["unknown"] = false;

            //Run the test in the background 
            testDiag.bgRunTest = new BackgroundWorker();
            testDiag.bgRunTest.DoWork += new DoWorkEventHandler(testDiag.bgRunDiags_DoWork);
            testDiag.bgRunTest.WorkerSupportsCancellation = true;
            testDiag.bgRunTest.WorkerReportsProgress = true;
            testDiag.bgRunTest.ProgressChanged += new ProgressChangedEventHandler(testDiag.bgRunDiags_ProgressChanged);
            testDiag.bgRunTest.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgRunDiags_RunWorkerCompleted);
            testDiag.bgRunTest.RunWorkerAsync(testDiag.DriveSelected);

            //Monitor progress while the test is running
            bg = new BackgroundWorker();
            bg.DoWork += new DoWorkEventHandler(bg_DoWork);
            bg.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bg_RunWorkerCompleted);
            bg.RunWorkerAsync();
        }
        
        public void bgRunDiags_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
          try
          {
            bool success = true;

            if (success)
            {
              // The handlers are detached before navigating so a later TestingVM on the shared
              // testDiag.bgRunTest does not invoke this instance's handlers.
              Application.Current.Properties["testRunning"] = false;
              bTestComplete = true;
              testDiag.bTestHasRun = true;
              // bgRunTest is replaced in TestingTasks, so these removals only affect the worker
              // this instance created.
              testDiag.bgRunTest.DoWork -= testDiag.bgRunDiags_DoWork;
              testDiag.bgRunTest.ProgressChanged -= testDiag.bgRunDiags_ProgressChanged;
              testDiag.bgRunTest.RunWorkerCompleted -= bgRunDiags_RunWorkerCompleted;
              bg.DoWork -= bg_DoWork;
              bg.RunWorkerCompleted -= bg_RunWorkerCompleted;
              // A stopped test has shown Results already (StopButtonCommandHandler).
              if (!bStopped)
                  Navigator.NavigateToUserControl(new Results(), true);
            }
          }
          catch
          {
          }
        }

        // this is the thread that's monitoring the running progress of the tests
        // it currently checks for change at about 2 times per second
        // the way the work is divided, this loop only runs as long as a test is running
        public void bg_DoWork(object sender, DoWorkEventArgs e)
        {
            // Polls every 500 ms until the selected drive reports complete or the completion
            // handler sets bTestComplete. Either condition ends the loop.
            while (testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState != csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_COMPLETE
                && !bTestComplete)            
            {
                string newprog;
                if (testDiag.ODDDrivesTest[testDiag.DriveSelected].PercentComplete == 0)  //no progress at beginning of test
                {
                    if (testDiag.ODDDrivesTest[testDiag.DriveSelected].TestState > 0)
                    {
                        //Estimate the progress rather than showing 0%; max = 25%
                        int estPct, timeRemaining;
                        // Elapsed time is measured from the start of Subtests[1], so that
                        // subtest's TimeStart must be set before TestState moves past zero.
                        int timeElapsed = (int)(DateTime.Now.Subtract(testDiag.ODDDrivesTest[testDiag.DriveSelected].Subtests[(int)csODDDiags.ODD_PROGRESS_TYPES.ODD_PROGRESS_PRETEST].TimeStart)).TotalSeconds;
                        timeRemaining = testDiag.ODDDrivesTest[testDiag.DriveSelected].EstTotalTime - timeElapsed;
                        // Integer percentage of the estimated total, e.g. 30 s elapsed of an
                        // estimate of 120 s gives 25. EstTotalTime must not be zero here or this
                        // divides by zero.
                        estPct = timeElapsed * 100 / testDiag.ODDDrivesTest[testDiag.DriveSelected].EstTotalTime;
                        if (estPct >= 25)
                        {
                            estPct = 25;
                            // Once the estimate hits the 25% cap, the remaining time is shown as
                            // four times the elapsed time, so it keeps growing instead of reaching
                            // zero or going negative.
                            timeRemaining = timeElapsed * 4;    //if progress is stalled, just keep counting until we're done
                        }
                        newprog = createProgessText(estPct, timeRemaining);
                    }
                    else    //before any test is running yet
                    {
                        newprog = "";
                    }
                }
                else //progress has been recorded for a subtest
                {
                    //This is the normal case where we show the progress report sent from the test
                    newprog = createProgessText(testDiag.ODDDrivesTest[testDiag.DriveSelected].PercentComplete, testDiag.ODDDrivesTest[testDiag.DriveSelected].TimeRemaining);
                }
                // This runs on the worker thread. ProgText raises PropertyChanged from there and
                // relies on WPF binding to marshal a scalar property change.
                displayProgress(newprog);

                Thread.Sleep(500);    //0.5 sec
            }
        }
        
        public void bg_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
        }

        private string createProgessText(int percentage, int timeInSeconds)
        {
            int timeOut = timeInSeconds;
            string abbrev = "";
            if (timeInSeconds <= 90) //90 seconds or fewer left, we'll count seconds, rounded up to 5 seconds
            {
                // Rounds up to a multiple of 5, e.g. 41 gives 45 and 0 stays 0. A negative input
                // also lands on a multiple of 5 at or below zero.
                timeOut = 5 * ((timeInSeconds+4)/5);
                abbrev = strAbbrevSecond;
            }
            else //more than 90 seconds, we'll count minutes
            {
                // Integer minutes plus one, e.g. 91 s gives 2 and 120 s gives 3, so a whole minute
                // is always added.
                timeOut = (timeInSeconds / 60) + 1; //overestimate to make sure we don't finish early
                abbrev = strAbbrevMinute;
            }
            // example of full string:  "14% complete, about 45 minutes left"
            string progText = Translations.Instance.GetTranslationFromKey("GLB_Test_Progress");
            // The translated format string is expected to take {0} percent, {1} amount and {2}
            // unit abbreviation.
            return String.Format(progText, percentage, timeOut, abbrev);
        }

        private void displayProgress(string line)
        {
            ProgText = line;
        }


        public string ProgText
        {
            get { return _progtext; }
            set { _progtext = value; OnPropertyChanged("ProgText"); }
        }

        string _progtext;

        #region stopbuttonhandler
        public void StopButtonCommandHandler(object sender)
        {
            // CancelAsync only sets a flag. The external process is killed below so the worker's
            // DoWork can return.
            bStopped = true;
            testDiag.bgRunTest.CancelAsync();
            // This flag is set only on a user stop; the Results screen can read it to tell a stop
            // apart from a normal finish.
            Application.Current.Properties["unknown"] = true;
            // Kill the process, so it does not block the shutting down of the window
            // This process is called "odd-diags"
            try
            {
                Process[] ODD_Process = Process.GetProcessesByName("odd-diags");

                foreach (Process proc in ODD_Process)
                {
                    proc.Kill();
                }
            }
            catch (Exception ex)
            {
                new GARRIRAException(GARRIRAException.SeverityLevel.Critical, GARRIRAException.ExceptionType.General, ex);
            }
            // Navigation happens right away; bgRunDiags_RunWorkerCompleted, which may still fire
            // later, then does not navigate to Results a second time.
            Navigator.NavigateToUserControl(new Results());
        }
        #endregion
    }
}
