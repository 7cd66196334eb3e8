using System;
using System.Reflection;
using System.Windows;
using System.Windows.Input;
using IXVEVO.SupportFramework.UI.ViewModel;
using IXVEVO.SupportFramework.UI.Navigation;
using System.Runtime.CompilerServices;
using IXVEVO.SupportFramework.UI.Utilities;
using IXVEVO.SupportFramework.Localization;

namespace OpticalDriveCheck.ViewModel
{
    class AboutOverlayVM : ViewModelBase
    {
        String versiontext;
        String versionbold;
        String copyrighttext;

        public ICommand OKCommand
        {
            get;
            set;
        }

        public AboutOverlayVM()
        {
            OKCommand = new RelayCommand(HandleOKCommand);

            VersionText = Assembly.GetExecutingAssembly().GetName().Version.ToString();

            CreateVersionText();
            CreateCopyrightText();
        }

        public void HandleOKCommand(Object sender)
        {
            // Only hides the overlay, so the page shown beneath it is left as it was.
            Navigator.SetOverlayVisibility(false);
        }

        private void CreateVersionText()
        {
            string versionText = Translations.Instance.GetTranslationFromKey("GLB_Version");

            // The trailing space keeps the label apart from the version text.
            VersionBold = versionText + " ";
        }

        private void CreateCopyrightText()
        {
            // The year is read from the clock when the overlay is built.
            CopyrightText = "©" + DateTime.Now.Year.ToString() + " Example Vendor Inc.";
        }
        #region Properties --------------------------------------   
        /// <summary>
        /// These setters raise no change notification, so values must be set before binding, as the
        /// constructor does.
        /// </summary>
        public String VersionText
        {
            get
            {
                return versiontext;
            }
            set
            {
                versiontext = value;
            }
        }

        public String VersionBold
        {
            get
            {
                return versionbold;
            }
            set
            {
                versionbold = value;
            }
        }

        public String CopyrightText
        {
            get
            {
                return copyrighttext;
            }
            set
            {
                copyrighttext = value;
            }
        }
        #endregion
    }
}
