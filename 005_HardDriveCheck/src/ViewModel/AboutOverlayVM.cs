using IXVEVO.SupportFramework.Localization;
using IXVEVO.SupportFramework.UI.Navigation;
using IXVEVO.SupportFramework.UI.ViewModel;
using System;
using System.Reflection;

namespace HardDriveCheck.ViewModel
{
    internal class AboutOverlayVM : ViewModelBase
    {
        public System.Windows.Input.ICommand OKCommand { get; set; }


        private HardDriveCheck.Model.Translations trans = new HardDriveCheck.Model.Translations();
        private string versiontext;
        private string versionbold;
        private string copyrighttext;
        private string aboutheadingtext;

        public AboutOverlayVM()
        {
            OKCommand = new RelayCommand(HandleOKCommand);
            VersionText = Assembly.GetExecutingAssembly().GetName().Version.ToString();
            CreateVersionText();
            CreateCopyrightText();
            CreateHeadingText();
        }

        public void HandleOKCommand(Object sender)
        {
            // Hides the overlay rather than navigating away, so the view underneath stays as it
            // was.
            Navigator.SetOverlayVisibility(false);
        }

        private void CreateVersionText()
        {
            VersionBold = Translations.Instance.GetTranslationFromKey("GLB_Version");
        }

        private void CreateHeadingText()
        {
            // Joins the About label and the title with one space and writes the backing field
            // directly.
            aboutheadingtext = Translations.Instance.GetTranslationFromKey("GLB_About") + " " + Translations.Instance.GetTranslationFromKey("RENTEDORCk_Title");
        }

        private void CreateCopyrightText()
        {
            // The year is read once, at construction.
            CopyrightText = "©" + DateTime.Now.Year.ToString() + " Velvito-Calmelix Development Company, L.P.";
        }

        public string VersionText
        {
            get { return versiontext; }
            set { versiontext = value; }
        }

        public string VersionBold
        {
            get { return versionbold; }
            set { versionbold = value; }
        }

        public string CopyrightText
        {
            get { return copyrighttext; }
            set { copyrighttext = value; }
        }

        public string AboutHeadingText
        {
            get { return aboutheadingtext; }
            set { aboutheadingtext = value; }
        }

    }
}
