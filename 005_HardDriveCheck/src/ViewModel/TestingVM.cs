using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using HardDriveCheck.Model;
using HardDriveCheck.View.Controls;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace HardDriveCheck.ViewModel
{
    /// <summary>
    /// Runs the drive test in the background (find the drives, then test one drive after the
    /// other), then shows each drive's result on the Selection page. Stop ends the run after the
    /// drive under test and marks the results as cancelled.
    /// </summary>
    public class TestingVM : ViewModelBase
    {
        public ICommand StopCommand { get; set; }
        private BackgroundWorker bgRunTest = new BackgroundWorker();
        private csHddDiags testDiag = (csHddDiags)(Application.Current.Properties["HDDDiags"]);
        private int percentcomplete;

        public TestingVM()
        {
            Application.Current.Properties["stopped"] = false;
            StopCommand = new RelayCommand(StopCommandHandler);

            bgRunTest.WorkerReportsProgress = true;
            bgRunTest.WorkerSupportsCancellation = true;
            bgRunTest.DoWork += new DoWorkEventHandler(bgRunTest_DoWork);
            bgRunTest.ProgressChanged += new ProgressChangedEventHandler(bgRunTest_ProgressChanged);
            bgRunTest.RunWorkerCompleted += new RunWorkerCompletedEventHandler(bgRunTest_RunWorkerCompleted);
            bgRunTest.RunWorkerAsync();
        }

        private void bgRunTest_DoWork(object sender, DoWorkEventArgs e)
        {
            testDiag.FindPhysicalDrives();
            for (uint drive = 0; drive < testDiag.TotalPhysicalDrives && !bgRunTest.CancellationPending; drive++)
            {
                testDiag.TestDrive(drive);
                bgRunTest.ReportProgress((int)((drive + 1) * 100 / testDiag.TotalPhysicalDrives));
            }
        }

        private void bgRunTest_ProgressChanged(object sender, ProgressChangedEventArgs e)
        {
            PercentComplete = e.ProgressPercentage;
        }

        private void bgRunTest_RunWorkerCompleted(object sender, RunWorkerCompletedEventArgs e)
        {
            SelectionVM results = new SelectionVM();
            for (uint drive = 0; drive < testDiag.TotalPhysicalDrives; drive++)
                results.HardDriveList.Add(new HardDrive(drive));
            Navigator.NavigateToUserControl(new Selection() { DataContext = results }, true);
        }

        public void StopCommandHandler(object sender)
        {
            Application.Current.Properties["stopped"] = true;
            bgRunTest.CancelAsync();
        }

        public int PercentComplete
        {
            get { return percentcomplete; }
            set
            {
                percentcomplete = value;
                OnPropertyChanged("PercentComplete");
            }
        }
    }
}
