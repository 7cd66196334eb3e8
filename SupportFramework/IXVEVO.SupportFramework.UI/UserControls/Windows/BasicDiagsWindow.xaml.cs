using System;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Threading;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.Logging;

namespace IXVEVO.SupportFramework.UI.UserControls.Windows
{
    /// <summary>
    /// The window of a BasicDiags program: takes the check the program stored as "diagObj", shows progress over the
    /// check's duration while RunDiagnostic runs off the UI thread, then shows TCResults (a pass by its translated
    /// text, a fail by its failure ID).
    /// </summary>
    public partial class BasicDiagsWindow : Window
    {
        private BasicDiagsModelBase diag = (BasicDiagsModelBase)Application.Current.Properties["diagObj"];
        private DispatcherTimer progressTimer = new DispatcherTimer { Interval = TimeSpan.FromMilliseconds(250) };
        private DateTime started;

        public BasicDiagsWindow()
        {
            InitializeComponent();
        }

        private void Window_Loaded(object sender, RoutedEventArgs e)
        {
            DiagProgress.Maximum = diag.GetDiagDuration();
            started = DateTime.Now;
            progressTimer.Tick += (s, a) => DiagProgress.Value = Math.Min((DateTime.Now - started).TotalMilliseconds, DiagProgress.Maximum);
            progressTimer.Start();
            Task.Run(() => diag.RunDiagnostic()).ContinueWith(t => ShowResult(), System.Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext());
        }

        private void ShowResult()
        {
            progressTimer.Stop();
            DiagProgress.Value = DiagProgress.Maximum;
            ResultType.Text = diag.TCResults.DiagResultType.ToString();
            if (diag.TCResults.DiagResultType == BasicDiagsResultsData.ResultType.Failed)
                ResultText.Text = Translations.Instance.GetTranslationFromKey("GLB_failure2") + " " + diag.TCResults.DiagResultText1;
            else
                ResultText.Text = Translations.Instance.GetTranslationFromKey(diag.TCResults.DiagResultText1);
        }
    }
}
