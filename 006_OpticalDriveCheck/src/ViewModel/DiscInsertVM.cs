/*
 * Drives the disc-insert step. On construction it marks the selected drive as having no media,
 * turns autoplay off, and ejects that drive's tray on a background thread, then waits for the user
 * to go on or skip. Next moves to DiscIdentification; Skip records an unknown result and goes to
 * Results. Settings and the drive test object both come from Application.Current.Properties, which
 * must hold "ODDDiags" before this is built.
 */
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.Model;
using OpticalDriveCheck.View.Controls;

namespace OpticalDriveCheck.ViewModel {
  class DiscInsertVM : ViewModelBase {
    #region ICommands

    public ICommand NextCommand {
      get;
      set;
    }

    public ICommand SkipCommand {
      get;
      set;
    }

    #endregion

    #region Model Variables

    private csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
    /// <summary>
    /// Read once at field initialization; if the entry is missing, testDiag is null and
    /// InsertDiscTasks throws inside the constructor.
    /// </summary>
    private csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];
    private TypeSupport typesupportdata = new TypeSupport();

    #endregion
    public DiscInsertVM() {
      SkipCommand = new RelayCommand(SkipHandler);
      NextCommand = new RelayCommand(NextHandler);
      InsertDiscTasks();
    }

    /// <summary>
    /// Prepare for the Eject by turning off the AUTORUN and 
    /// Ejecting the tray
    /// </summary>
    private void InsertDiscTasks()
    {
      testDiag.ODDDrivesTest[(int)testDiag.DriveSelected].isMediaLoaded = false;
      csODDDiags.DisableAutoplay();

      // Ejecting runs off the UI thread so the view can appear while the tray moves; IsBackground
      // lets the process exit without waiting for it.
      var BGEject = new System.Threading.Thread(new System.Threading.ThreadStart(this.BackGroundEjectThread));
      BGEject.IsBackground = true;
      BGEject.Start();
    }

    /// <summary>
    /// Background ejecting thread 
    /// </summary>
    private void BackGroundEjectThread() {
      IMAPI2.Interop.MsftDiscRecorder2 objDR = null;
      try {
        objDR = new IMAPI2.Interop.MsftDiscRecorder2Class();
        objDR.InitializeDiscRecorder(
          testDiag.ODDDrivesTest[(int)testDiag.DriveSelected].UniqueID);
        objDR.EjectMedia();
      } catch {
      } finally {
        if (objDR != null) {
          System.Runtime.InteropServices.Marshal.ReleaseComObject(objDR);
        }
      }

    }

    private void NextHandler(object sender) {

      Navigator.NavigateToUserControl(new DiscIdentification(), true);
    }

    /// <summary>
    /// Skip the disc insert if the drive is faulted
    /// </summary>
    /// <param name="sender"></param>
    private void SkipHandler(object sender) {

      Application.Current.Properties["unknown"] = true;
      Navigator.NavigateToUserControl(new Results(), true);
    }

    #region Properties

    public TypeSupport TypeSupportData {
      get {

        return typesupportdata;
      }
      set {
        typesupportdata = value;
      }
    }

    #endregion
  }
}
