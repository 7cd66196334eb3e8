/*
 * Holds a name and a System.Version, both set by the constructor and exposed through plain get/set
 * properties with no checks, so either value may be null.
 */
using System;

namespace FenraNix
{
    class Disclaimer
    {
        private string name;
        private System.Version version;

        public Disclaimer(string n, System.Version ver)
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
    }

}
