/*
 * Builds the drive-selection screen. It finds optical drives through the shared ODDDiags object,
 * turns each one into an OpticalDrive entry in OpticalDriveList, and sets the prompt text and
 * visibility values the view binds to. The constructor calls FillDrives, which chooses the
 * first-detection path or the repeat path by testDiag.bFirstDetection; both paths run FindDrives
 * and then UpdateODDInfo on the calling thread. With no drives it shows NoDriveOverlay; otherwise
 * StartTestCommand moves on to DiscInsert.
 */
using System;
using System.Collections.ObjectModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using OpticalDriveCheck.Model;
using OpticalDriveCheck.View;
using OpticalDriveCheck.View.Controls;
using OpticalDriveCheck.View.Overlays;

namespace OpticalDriveCheck.ViewModel {
  public class SelectionVM : ViewModelBase {
    // Thread Control
    public bool bDriveDetectionComplete = true;
    private bool bNoDevicesDetected = false;
    private static int iNoDeviceDetectedCnt = 0;

    #region ICommands

    public ICommand StartTestCommand {
      get;
      set;
    }
    #endregion

    #region Model Variables

    private csSettings HCSettings = (csSettings)Application.Current.Properties["csSettings"];
    private csODDDiags testDiag = (csODDDiags)Application.Current.Properties["ODDDiags"];

    #endregion
    #region Text and Visibility Management

    private String nextstepprompt;
    private String detailstext;

    private Visibility nextvisibility;
    private Visibility detailsvisibility;
    private Visibility troubleshootervisibility = Visibility.Hidden;

    #endregion


    public ObservableCollection<OpticalDrive> opticalDriveList = new ObservableCollection<OpticalDrive>();

    public SelectionVM() {
      StartTestCommand = new RelayCommand(StartTestCommandHandler);
      FillDrives();
    }

    private void FillDrives() {
      // Clearing bFirstDetection on the shared ODDDiags object sends later SelectionVM instances
      // to the else path.
      if (testDiag.bFirstDetection) {
        bDriveDetectionComplete = false;
        ODDDetectionAndDisplayThread();
        testDiag.bFirstDetection = false;
      } else {
        testDiag.FindDrives();
        UpdateODDInfo();
      }

      // While detection is marked incomplete, Next is hidden and the wait prompt replaces any
      // prompt UpdateODDInfo set.
      if (!bDriveDetectionComplete) {
        NextStepPrompt = Translations.Instance.GetTranslationFromKey("HPODDCk_WaitForODDDetection");
        NextVisibility = Visibility.Hidden;
        return;
      }
      // With zero drives, UpdateODDInfo has already shown NoDriveOverlay as an overlay; this also
      // navigates to it as the main control.
      if (testDiag.TotalODDDrives != 0) {
        NextVisibility = Visibility.Visible;
      } else if (testDiag.TotalODDDrives == 0) {
        Navigator.NavigateToUserControl(new NoDriveOverlay(), true);
      }
    }

    /// <summary>
    /// Find the ODD Drives and Display the data
    /// Only called on the first detection of drives
    /// </summary>
    private void ODDDetectionAndDisplayThread() {
      // Runs synchronously despite its name, so the flag is true and the list is filled before
      // FillDrives continues.
      testDiag.FindDrives();
      bDriveDetectionComplete = true;
      UpdateODDInfo();
    }

    /// <summary>
    /// Delegate that will update the Optical Drive Information 
    /// and possibly display another Overlay
    /// </summary>
    private delegate void ODDDetectDisplay();

    /// <summary>
    /// Update the Optical Drive Information and possibly 
    /// display another Overlay
    /// </summary>
    private void UpdateODDInfo() {
      // A debug setting can force zero drives so the no-drive path can be exercised on a machine
      // that has drives.
      if (testDiag.DISPLAY_DEBUG_CONTENT == "DEBUGSimulateNoODD")
        testDiag.TotalODDDrives = 0;

      if (testDiag.TotalODDDrives == 0) {
        App.logger.LogMessage("No Drives found");
        Navigator.SetOverlayContent(new NoDriveOverlay());
        Navigator.SetOverlayVisibility(true);
      } else {
        NextStepPrompt = Translations.Instance.GetTranslationFromKey("HPODDCk_strTestChoice_Title");
        DetailsText = Translations.Instance.GetTranslationFromKey("HPODDCk_strTestChoice_Desc1");
        TroubleShooterVisibility = Visibility.Collapsed;
        NextVisibility = Visibility.Visible;
        // Entries are appended without clearing opticalDriveList, so each call adds one item per
        // drive; i indexes ODDDrivesTest and is also passed to the OpticalDrive constructor.
        for (uint i = 0; i < testDiag.TotalODDDrives; i++) {
          OpticalDrive od = new OpticalDrive(i);
          // Name is the drive letter, a backslash and a space, then the model; DriveLetter "E:"
          // with Model "ModelX" gives "E:\ ModelX".
          od.Name = testDiag.ODDDrivesTest[i].DriveLetter + "\\ " + testDiag.ODDDrivesTest[i].Model;
          od.ModelData = testDiag.ODDDrivesTest[i].Model;
          od.FirmwareData = testDiag.ODDDrivesTest[i].FirmwareVersion;
          // The supported-media string is computed only while it is still null, then reused on
          // later visits.
          if (testDiag.ODDDrivesTest[i].SupportMediaString == null) {
            testDiag.ODDDrivesTest[i].GetSupportedMediaString();
          }
          od.TypeData = testDiag.ODDDrivesTest[i].SupportMediaString;

          opticalDriveList.Add(od);

        }
        App.logger.LogMessage(opticalDriveList.Count + " optical drives added.");
      }
    }
    /// <summary>
    /// The setter does not raise PropertyChanged, so an existing binding does not see a replaced
    /// collection; items added to it do show, because ObservableCollection notifies on changes.
    /// </summary>
    public ObservableCollection<OpticalDrive> OpticalDriveList {
      get {
        return opticalDriveList;
      }
      set {
        opticalDriveList = value;
      }
    }
    public void StartTestCommandHandler(object sender) {
      Navigator.NavigateToUserControl(new DiscInsert(), true);
    }

    /// <summary>
    /// Each setter raises OnPropertyChanged with the property name as a string, which must change
    /// along with any rename.
    /// </summary>
    public String NextStepPrompt {
      get {
        return nextstepprompt;
      }
      set {
        nextstepprompt = value;
        OnPropertyChanged("NextStepPrompt");
      }
    }

    public String DetailsText {
      get {
        return detailstext;
      }
      set {
        detailstext = value;
        OnPropertyChanged("DetailsText");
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

    public Visibility DetailsVisibility {
      get {
        return detailsvisibility;
      }
      set {
        detailsvisibility = value;
        OnPropertyChanged("DetailsVisibility");
      }
    }

    public Visibility TroubleShooterVisibility {
      get {
        return troubleshootervisibility;
      }
      set {
        troubleshootervisibility = value;
        OnPropertyChanged("TroubleShooterVisibility");
      }
    }


  }
}
