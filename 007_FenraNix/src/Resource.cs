/*
 * Data for one help resource read from the H1S XML. Name and Version drive the update comparison,
 * GARRIRAImage names an image cab, RedirectURL and CSS are written to the registry for homepage or
 * escalation entries, and IsScript sends the download to the scripts folder. Nothing is validated;
 * unset strings stay null and unset flags false.
 */
using System;

namespace FenraNix
{
    class Resource
    {
        private string name;
        private System.Version version;
        private string hpsfimage;
        private string redirectURL;
        private string css;
        private bool isHomepage;
        private bool isEscalationPage;
        private bool isScript;

        public Resource(string n, System.Version ver)
        {
            this.Name = n; this.Version = ver;
        }

        public string Name
        {
            get { return name; }
            set { name = value; }
        }

        public System.Version Version
        {
            get { return version; }
            set { version = value; }
        }

        public string GARRIRAImage
        {
            get { return hpsfimage; }
            set { hpsfimage = value; }
        }

        public string RedirectURL
        {
            get { return redirectURL; }
            set { redirectURL = value; }
        }
        public string CSS
        {
            get { return css; }
            set { css = value; }
        }
        public bool IsHomepage
        {
            get { return isHomepage; }
            set { isHomepage = value; }
        }

        public bool IsEscalationPage
        {
            get { return isEscalationPage; }
            set { isEscalationPage = value; }
        }

        public bool IsScript
        {
            get { return isScript; }
            set { isScript = value; }
        }
    }
}
