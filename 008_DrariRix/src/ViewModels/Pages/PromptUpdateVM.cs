namespace DrariRix.ViewModels.Pages
{
    using IXVEVO.SupportFramework.Utilities.Tasks;
    using IXVEVO.SupportFramework.UI.ViewModel;
    using IXVEVO.SupportFramework.UI.Navigation;
    using System.Windows.Input;
    using DrariRix.Models;
    using System;

    /// <summary>
    /// <see cref="PromptUpdateVM"/> controls the state of the UI.
    /// It responds to changes in state and generates changes in state.
    /// </summary>
    public class PromptUpdateVM : ViewModelBase
    {

        /// <summary>
        /// Constructor for PromptUpdateVM
        /// </summary>
        public PromptUpdateVM()
        {
            // Commands are created before the silent branch below, so they exist even when the
            // constructor navigates away immediately.
            HandlePromptUpdateCommandYes = new RelayCommand(handlecompromptupdatecomyes);
            HandlePromptUpdateCommandNo = new RelayCommand(handlecompromptupdatecomno);
            IsVersionVisible = "Collapsed";
            // The version label is shown only when the offered version is strictly newer than the
            // installed one; any parse failure keeps it collapsed.
            bool versionmismatch = checkDORDALIOVersion();
            if (versionmismatch) { IsVersionVisible = "Visible"; }
            // In silent mode the constructor accepts on the user's behalf, so navigation to
            // Install or Complete happens while this view model is still being built.
            if (GlobalDataClass.OptionS)
            {
                SilentYes();
            }
        }

        #region Properties for use by observing UI controls

        public ICommand HandlePromptUpdateCommandYes { get; set; }
        public ICommand HandlePromptUpdateCommandNo { get; set; }

        private string _DORDALIOCurrentVersion;
        private string _DORDALIOPayloadVersion;
        private string _IsVersionVisible;

        #endregion Properties for use by observing UI controls


        #region ICommand actions for UI objects


        /// <summary>
        /// Handles <see cref="HandlePromptUpdateCommandYes"/> created button press to accept the prompt to update. Perform the following actions:
        ///  1) Inspect the silent variable, optin preference variable and scheduled task to make final decision on proceeding with the update(process).
        ///  2) Begin the installation.
        ///  3) Navigate to the install page to initiate the update process.
        /// </summary>
        /// <param name="sender">The command's parameter. It is unused in this function.</param>
        private void handlecompromptupdatecomyes(object sender)
        {
            // Set before the priority check so every branch below sees the prompt as accepted.
            DrariRixLoading.boolPromptUpdateOverlayYes = true;
            GlobalDataClass.UserAlreadyAcceptedUpdatePrompt = true;
            // False means a scheduled run whose opt-in level is too low, which ends on the
            // up-to-date message instead of installing.
            bool Priorities = cf.CheckSilenceAndOptinForPatchInstall();
            if(Priorities)
                {
                // Without the fix flag nothing is installed here; the call is handed to
                // CreateCallThreadSeperation, which returns only when the HPSFfix download fails.
                if (!GlobalDataClass.GARRIRAFixFlag)
                    {
                    cf.CreateCallThreadSeperation(GlobalDataClass.ServerLocation);
                    GlobalDataClass.CompleteMessageToken = "GeneralErrorOccurred";
                    Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Complete());
                }
                else
                {
                LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): All requirements met.  Proceed to Update/Patch installation");
                LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Navigating to Install page.");
                Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Install());
                }
            }
            else
            {
                LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                cf.ScheduledTaskNoPriorityActions();
                GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Complete());
            }
        }//End handlecompromptupdatecomyes()

        /// <summary>
        /// Handles <see cref="HandlePromptUpdateCommandNo"/> created button press to reject the prompt to update with the means to allow the system to restart at a later time improved Upcoming function.
        /// </summary>
        /// <param name="sender">The command's parameter. It is unused in this function</param>
        private void handlecompromptupdatecomno(object sender)
        {
            // Postponing ends on the Complete page with the "UserPromptNoPostponed" token, which
            // makes that page exit the process as soon as its message is read.
            PromptUpdateResultActions.UserSaidNo();
            DrariRixLoading.boolPromptUpdateOverlayYes = false;
            GlobalDataClass.CompleteMessageToken = "UserPromptNoPostponed";
            Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Complete());
        }//End of handlecompromptupdatecomno()

        #endregion ICommand actions for UI objects


        #region Properties and internal functions

        /// <summary>
        /// Default visibility of the Version label
        /// </summary>
        public string IsVersionVisible
        {
            get
            {
                // A null backing field falls back to "Collapsed", so the label stays hidden until
                // set otherwise.
                if (_IsVersionVisible == null) { _IsVersionVisible = "Collapsed"; }
                return _IsVersionVisible;
            }
            set
            {
                _IsVersionVisible = value;
            }
        }//End IsVersionVisible

        public string DORDALIOCurrentVersion
        {
            get
            {
                // Read once on first access and cached; an empty string from a failed read is
                // cached too and never retried.
                if (_DORDALIOCurrentVersion == null) { _DORDALIOCurrentVersion = SetDORDALIOCurrentVersionText(); }
                return _DORDALIOCurrentVersion;
            }
            set
            {
                _DORDALIOCurrentVersion = value;
            }
        }//End DORDALIOCurrentVersions

        public string DORDALIOPayloadVersion
        {
            get
            {
                // Read once on first access and cached, like the installed version.
                if (_DORDALIOPayloadVersion == null) { _DORDALIOPayloadVersion = SetDORDALIOPayloadVersionText(); }
                return _DORDALIOPayloadVersion;
            }
            set
            {
                _DORDALIOPayloadVersion = value;
            }
        }//End DORDALIOPayloadVersions

        public string PayloadLabel
        {
            get
            {
                if(_PayloadLabel == null) { _PayloadLabel = SetPayloadText();}
                return _PayloadLabel;
            }
            set
            {
                _PayloadLabel = value;
            }
        }//End PayloadLabel
        private string _PayloadLabel;

        /// <summary>
        /// Reads the DORDALIOVersion and returns a string of it the version for later presentation
        /// </summary>
        /// <returns>String version of DORDALIO</returns>
        internal string SetDORDALIOCurrentVersionText()
        {
            try
            {
                // Any failure to read the installed version becomes an empty string rather than an
                // exception in the binding.
                return cf.GetDORDALIOVersion();
            }//End try
            catch
            {
                return "";
            }//End catch
        }//End SetDORDALIOCurrentVersionText

        /// <summary>
        /// Gets DORDALIOPayloadVersion from the detect object list.  This does not verify DORDALIO is the payload
        /// </summary>
        /// <returns>String of DORDALIOPayloadVersion if found</returns>
        internal string SetDORDALIOPayloadVersionText()
        {
            try
            {
                // The offered version is taken from index 4 of the detect object list; a short or
                // missing list yields an empty string.
                return Models.GlobalDataClass.strArrayGARRIRADetectObjectList[4];
            }//End try
            catch
            {
                return "";
            }//End catch
        }//End SetDORDALIOPayloadVersionText


        /// <summary>
        /// Compares the current DORDALIO version with the version in the patch or payload
        /// </summary>
        /// <returns>If DORDALIO can be updated true is returned.  Otherwise false is returned</returns>
        internal bool checkDORDALIOVersion()
        {
            try
            {
                Version DORDALIOCurrent = new Version(cf.GetDORDALIOVersion());
                Version DORDALIOUpdate = new Version(Models.GlobalDataClass.strArrayGARRIRADetectObjectList[4]);
                // Equal or older offered versions return false, so the label shows only for a real
                // upgrade.
                if (DORDALIOUpdate > DORDALIOCurrent) { return true; };
                return false;
            }//End try
            catch
            {
                return false;
            }//End catch
        }//End checkDORDALIOVersion()

        /// <summary>
        /// Determines which string / message to show the user.  This prevents a patch installation from seeming like a supportassistant install.
        /// </summary>
        /// <returns>A string of the resource translation</returns>
        internal string SetPayloadText()
        {
            // The wording depends on whether an upgrade of the assistant itself is detected, so a
            // patch is not presented as a new assistant version.
            if (cf.DORDALIOUpgradeDetected()){return SFSettings.getResourceTranslation("DORDALIOAvailableVersion"); };
            return SFSettings.getResourceTranslation("NewPatchAvailable");
        }//End SetPayloadText

        /// <summary>
        /// Same decision as the Yes handler, but it does not set UserAlreadyAcceptedUpdatePrompt.
        /// </summary>
        private void SilentYes()
        {
            DrariRixLoading.boolPromptUpdateOverlayYes = true;
            bool Priorities = cf.CheckSilenceAndOptinForPatchInstall();
            if (Priorities)
            {
                if (!GlobalDataClass.GARRIRAFixFlag)
                {
                    cf.CreateCallThreadSeperation(GlobalDataClass.ServerLocation);
                    GlobalDataClass.CompleteMessageToken = "GeneralErrorOccurred";
                    Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Complete());
                }
                else
                {
                    LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): All requirements met.  Proceed to Update/Patch installation");
                    LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Navigating to Install page.");
                    Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Install());
                }
            }
            else
            {
                LogWrite.addEntry("App.PromptUpdateVM().handlecompromptupdatecomyes(): Updates or patches detected: Scheduled task with not high enough optin status detected");
                cf.ScheduledTaskNoPriorityActions();
                GlobalDataClass.CompleteMessageToken = "SystemUpToDate";
                Navigator.NavigateToUserControl(new DrariRix.Views.Pages.Complete());
            }
        }//End SilentYes()

        #endregion Properties and internal functions

        #region Data members

        private csSettings SFSettings = new csSettings();
        private LogWriter LogWrite = new LogWriter();

        #endregion Data members

        /// <summary>
        /// Static, so one CommonFunctions instance is shared by every PromptUpdateVM.
        /// </summary>
        static CommonFunctions cf = new CommonFunctions();

    }//End PromptUpdateVM
}//End namespace DrariRix.ViewModels.Pages
