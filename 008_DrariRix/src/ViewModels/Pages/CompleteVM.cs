namespace DrariRix.ViewModels.Pages
{
    using System;
    using System.Windows.Input;
    using IXVEVO.SupportFramework.UI.ViewModel;
    using IXVEVO.SupportFramework.Utilities.Tasks;
    using System.Windows;
    using DrariRix.Models;
    using System.Windows.Controls;
    using System.Collections.Generic;
    using System.Windows.Documents;

    /// <summary>
    /// Shows the outcome named by the complete message token; in silent mode it ends the process as
    /// soon as it is constructed.
    /// </summary>
    public class CompleteVM : ViewModelBase
    {
        internal string strCompleteMessageToken;
        internal string strHPSAURL = "http://support.example/go/assistant";

        public CompleteVM()
        {
            // The global token is copied first so the registry override below can replace it, and
            // all later reads use this copy.
            strCompleteMessageToken = GlobalDataClass.CompleteMessageToken;
            CompleteMessageOverride();
            HandleCommandOK = new RelayCommand(handlecomok);
            HandleCommandGoToWebsite = new RelayCommand(handlecommandgotowebsite);
            // Must run before any hyperlink is built, because the link text comes from strHPSAURL.
            SetHPSAURL();
            IsLinkVisible = "Collapsed";
            // The help link is visible only for the general error outcome.
            if (strCompleteMessageToken == "GeneralErrorOccurred") { IsLinkVisible = "Visible"; }
            // Silent mode exits here, so none of the bound properties are ever read and no page is
            // shown.
            if (GlobalDataClass.OptionS) { Environment.Exit(0); };
        }
        

        #region Properties for use by observing UI controls


        public ICommand HandleCommandOK { get; set; }
        /// <summary>
        /// OK ends the whole process, not just this page.
        /// </summary>
        private void handlecomok(object sender) { Environment.Exit(0); }
        
        public ICommand HandleCommandGoToWebsite { get; set; }
        private void handlecommandgotowebsite(object sender) { CommonTasks.LaunchRedirector("DordalioCountrySites"); }

        #endregion Properties for use by observing UI controls

        #region Properties and internal functions

        /// <summary>
        /// Sets the "conversation" on the Complete page according to the outcome of the DrariRix application.  A hyperlink will render for some "CompleteMessageTokens"
        /// </summary>
        public List<Inline> CompleteMessageInline
        {
            get
            {
                List<Inline> CompleteConversation = new List<Inline>();
                // Rebuilt on every read, so each binding gets new Inline objects that are not
                // shared between text containers.
                switch (strCompleteMessageToken)
                {
                    case "SystemUpToDate":
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("UPGSuccess") });

                        break;
                    case "UserPromptNoPostponed":
                        // The process exits here, so the "UpdatePostponed" text after it is never
                        // shown.
                        Environment.Exit(0); //Needed to exit the app since a manual close is required to restart DORDALIO.
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("UpdatePostponed") });
                        break;
                    case "GeneralErrorOccurred":
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("UPGFail") });
                        // The error text is split around the link: "UPGFail", the link, then
                        // "UPGFail2".
                        CompleteConversation.Add(DORDALIOHyperLink());
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("UPGFail2") });
                        break;
                    case "NoInternet":
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("Not_connected") });
                        break;
                    // Unknown tokens, including "InstallPatches" and "UserUpdatePromptNeeded",
                    // show the success text.
                    default:
                        CompleteConversation.Add(new Run { Text = SFSettings.getResourceTranslation("UPGSuccess") });
                        break;
                }
                return CompleteConversation;
            }
        }

        /// <summary>
        /// Return a proper string of the complete message.  If the CompleteMessageToken is not in the following list then a simple success message is returned.
        /// </summary>
        public string CompleteMessage
        {
            get
            {
                // Computed once and cached; for "UserPromptNoPostponed" the first read exits the
                // process.
                if (_completemessage == null) { _completemessage = SetCompleteMessageText(strCompleteMessageToken); }
                return _completemessage;
            }
            set
            {
                _completemessage = value;
            }
        }
        private string _completemessage;

        /// <summary>
        /// Sets the default visibility of a hyperlink to the horizon page.  It will only render in the event of an error.
        /// </summary>
        public string IsLinkVisible
        {
            get
            {
                if (_IsLinkVisible == null) { _IsLinkVisible = "Collapsed"; }
                return _IsLinkVisible;
            }
            set
            {
                _IsLinkVisible = value;
            }
        }//End IsLinkVisible
        private string _IsLinkVisible;

        /// <summary>
        /// Gets the HP Support Assistant version number for inclusion to the "UpgradeComplete" textblock as well as the GARRIRA Version.
        /// </summary>
        public string DORDALIOCurrentVersion
        {
            get
            {
                // Cached after the first read; a failed read caches an empty string.
                if (_DORDALIOCurrentVersion == null) { _DORDALIOCurrentVersion = SetDORDALIOCurrentVersionText(); }
                return _DORDALIOCurrentVersion;
            }
            set
            {
                _DORDALIOCurrentVersion = value;
            }
        }//End DORDALIOCurrentVersion
        private string _DORDALIOCurrentVersion;

        /// <summary>
        /// Retrieves a DORDALIO version in string form
        /// </summary>
        /// <returns></returns>
        internal string SetDORDALIOCurrentVersionText()
        {
            try
            {
                return cf.GetDORDALIOVersion();
            }//End try
            catch
            {
                return "";
            }//End catch
        }//End SetDORDALIOCurrentVersionText

        /// <summary>
        /// This determines the complete message After the DrariRix process has completed to communicate the outcome to the user.
        /// </summary>
        /// <param name="strMessageToken"></param>
        /// <returns></returns>
        internal string SetCompleteMessageText(string strMessageToken)
        {
            switch (strMessageToken)
            {
                case "SystemUpToDate":
                    return SFSettings.getResourceTranslation("UPGSuccess");
                case "UserPromptNoPostponed":
                    Environment.Exit(0); //Needed to exit the app since a manual close is required to restart DORDALIO.
                    return SFSettings.getResourceTranslation("UpdatePostponed");
                case "GeneralErrorOccurred":
                    // Uses the title resource, unlike the inline message, which uses the body
                    // resources.
                    return SFSettings.getResourceTranslation("UPGFailTitle");
                case "NoInternet":
                    return SFSettings.getResourceTranslation("Not_connected");
                default:
                    return SFSettings.getResourceTranslation("UPGSuccess");
            }//End switch
        }//End SetCompleteMessageText

        /// <summary>
        /// This function will determine the language/locale of the user in order to ensure they go to a relevant DORDALIO horizon page
        /// </summary>
        internal void SetHPSAURL()
        {
            string stringAslLanguage = SFSettings.getAslLanguage();
            // Only "ja-JP" gets its own page; every other language, including an empty one, gets
            // the default address.
            switch (stringAslLanguage)
            {
                case "ja-JP":
                    strHPSAURL = "http://support.example/program/assistant/jp/ja/";
                    break;
                default:
                    strHPSAURL = "http://support.example/go/assistant";
                    break;
            }//End switch
        }//End SetHPSAURL

        /// <summary>
        /// This function registers the hyperlink to the horizon page.  This only occurs in the event of an error.
        /// </summary>
        /// <returns></returns>
        private Hyperlink DORDALIOHyperLink()
        {
            //The goal in this section is to provide a hyperlink without requiring the user to have a web client.
            Hyperlink Link = new Hyperlink();
            // The URL is shown as text inside the Hyperlink, and clicking it goes through the
            // redirector rather than opening this address.
            TextBlock DORDALIOTextURL = new TextBlock();
            DORDALIOTextURL.HorizontalAlignment = System.Windows.HorizontalAlignment.Right;
            DORDALIOTextURL.Text = strHPSAURL;
            Link.Inlines.Add(DORDALIOTextURL);
            // The handler is attached to each new Hyperlink, and a new one is built on every read
            // of CompleteMessageInline.
            Link.Click += HPSAURLLink_Click;
            return Link;
        }//End DORDALIOHyperLink

        /// <summary>
        /// This uses teh GARRIRA common tasks object to launch the support website that is appropriate for the locale of the user.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void HPSAURLLink_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            try
            {
                // Opens the "DordalioCountrySites" redirector; strHPSAURL is used only as the
                // displayed text.
                IXVEVO.SupportFramework.Utilities.Tasks.CommonTasks.LaunchRedirector("DordalioCountrySites");
            }
            catch(Exception)
            {
                //Catch in the event that the default web page application failed to launch.
            }
        }

        /// <summary>
        ///     This function allows an override of the normal complete message that can occur for testing purposes.  The 
        ///     registry value is GARRIRACompleteMessage under the DrariRixTest software key.
        ///     The value that can be entered and their respective outcomes are below:
        ///         0    -    No override,normal function
        ///         1    -    SystemUpToDate
        ///         2    -    GeneralErrorOccurred
        ///         3    -    InstallPatches
        ///         4    -    NoInternet
        ///         5    -    UserUpdatePromptNeeded
        ///         6    -    UserPromptNoPostponed
        /// </summary>
        private void CompleteMessageOverride()
        {
            try
            {
                // The setting comes from the DrariRixTest software key; a missing or unreadable
                // value falls back to the global token.
                string Value = cf.RegistryReaderSoftware("MellaDor\\DrariRixTest\\GARRIRACompleteMessage");
                switch (Value)
                {
                    // "0" and any unlisted value keep the token set by the rest of the updater.
                    case "0":
                        strCompleteMessageToken = GlobalDataClass.CompleteMessageToken;
                        break;
                    case "1":
                        strCompleteMessageToken = "SystemUpToDate";
                        break;
                    case "2":
                        strCompleteMessageToken = "GeneralErrorOccurred";
                        break;
                    case "3":
                        strCompleteMessageToken = "InstallPatches";
                        break;
                    case "4":
                        strCompleteMessageToken = "NoInternet";
                        break;
                    case "5":
                        strCompleteMessageToken = "UserUpdatePromptNeeded";
                        break;
                    case "6":
                        // Forcing this value makes the page exit as soon as the message is read.
                        strCompleteMessageToken = "UserPromptNoPostponed";
                        break;
                    default:
                        strCompleteMessageToken = GlobalDataClass.CompleteMessageToken;
                        break;
                }//End switch
            }//End try
            catch
            {
                strCompleteMessageToken = GlobalDataClass.CompleteMessageToken;
            }//End catch

        }//End CompleteMessageOverride
        #endregion Properties and internal functions

        #region Data members
        
        /// <summary>
        /// Static, so one CommonFunctions instance is shared by every CompleteVM.
        /// </summary>
        static CommonFunctions cf = new CommonFunctions();

        private csSettings SFSettings = new csSettings();

        #endregion Data members

    }//End class CompleteVM

}//End namespace DrariRix.ViewModels.Pages
