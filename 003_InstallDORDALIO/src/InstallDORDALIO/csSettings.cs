/*
 * Collects facts about the machine and reads or writes the installer's registry state, turning
 * most failures into defaults such as "", null or false. Most registry paths insert str64RegPath
 * right after "Software\\", so on a 64-bit system the values go to the Wow6432Node view; that
 * prefix and the Program Files path are computed once and cached. Two filter checks compare
 * entries in InstallFilters.xml, next to the executable, with values read from WMI, and they
 * report whether the install should be skipped. getAslLanguage picks a locale element name that
 * getResourceTranslation uses as an XPath step into an embedded localization XML. Progress and
 * errors are appended to the shared Program.sbInstall builder.
 */
using System;
using Microsoft.Win32;
using System.Threading;
using System.IO;
using System.Diagnostics;
using System.Windows.Forms;
using System.Reflection;
using System.Xml;
using System.Management;
using System.Security.Cryptography;
using System.Globalization;

namespace InstallDORDALIO
{
    /// <summary>
    /// Holds no settings of its own apart from two lazily cached path strings and the last loaded
    /// localization document. Every other member reads from or writes to the registry, WMI, running
    /// processes or files each time it is called.
    /// </summary>
    class csSettings
    {
        /// <summary>
        /// Rebuilt by getResourceTranslation on every call; no other member of the class reads it.
        /// </summary>
        XmlDocument document;
        /// <summary>
        /// Backing caches for str64RegPath and progFilesPath. A null value means the property has
        /// not been read yet.
        /// </summary>
        string m_str64RegPath, m_progFilesPath;
        #region Public Properties
        /// <summary>
        /// Expands the PROCESSOR_ARCHITECTURE environment variable and tests whether it contains
        /// "64". "AMD64" gives true and "x86" gives false. If the variable is unset,
        /// ExpandEnvironmentVariables returns the text unchanged, which contains no "64", so the
        /// result is false.
        /// </summary>
        internal bool is64Bit
        {
        	get
	        {
                return Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%").Contains("64");
	        }
        }

        /// <summary>
        /// Registry segment inserted after "Software\\" by most key paths here, for example
        /// "Software\\Wow6432Node\\..." when is64Bit is true and "Software\\..." otherwise. It is
        /// computed on first use and then reused.
        /// </summary>
        internal string str64RegPath
        {
            get
            {
                if (m_str64RegPath == null)
                {
                    m_str64RegPath = (is64Bit) ? "Wow6432Node\\" : "";
                }
                return m_str64RegPath;
            }
        }

        /// <summary>
        /// Program Files folder with " (x86)" appended when is64Bit is true, for example
        /// "C:\\Program Files" becomes "C:\\Program Files (x86)". It is cached after the first read
        /// and is the base of getMainAppPath.
        /// </summary>
        internal string progFilesPath
        {
            get
            {
            if (m_progFilesPath == null)
            {
                m_progFilesPath = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + ((is64Bit) ? " (x86)" : "");
            }
            return m_progFilesPath;
            }
        }
        #endregion
        #region Contructors
        /// <summary>
        /// Sets nothing up; the cached paths fill in on first access and the document field on the
        /// first translation lookup.
        /// </summary>
        internal csSettings()
        {
        }
        #endregion
        #region Private Methods
        /// <summary>
        /// Reads SystemFamily from the root\wmi namespace and returns at most its first 11
        /// characters in upper case. IsPLFilteredOut compares this value with the filter file's
        /// ProductLine entries.
        /// </summary>
        public String getProductLineFirst11FromWMI()
        {
            // Fallback used when the query returns no rows or throws before assigning. It is
            // already 11 characters long and upper case, so the trimming and ToUpper leave it
            // unchanged.
            string productLine = "103C_5335KV";
            
            try
            {
                string strQuery = "Select SystemFamily from MS_SystemInformation";
                // The using block disposes the searcher even when enumeration throws.
                using (ManagementObjectSearcher query = new ManagementObjectSearcher("root\\wmi", strQuery))
                {
                    // Only the first returned instance is used; the break stops after it.
                    foreach (ManagementObject mgmtobject in query.Get())
                    {
                        productLine = (string)mgmtobject["SystemFamily"];
                        break;
                    }
                    // Trims longer values; for example a 15-character family "abcdefghijklmno"
                    // becomes "abcdefghijk" and then "ABCDEFGHIJK" after ToUpper.
                    if (productLine.Length > 11)
                    {
                        productLine = productLine.Substring(0, 11);
                    }
                }
            }
            catch (Exception ex)
            {
                // A failure is logged and the method goes on to return whatever productLine holds
                // at that point.
                Program.sbInstall.AppendLine("Exception in getProductLineFirst11FromWMI: " + ex.Message);
            }
            // The result is upper case, so a filter entry only matches if it is written in upper
            // case too.
            return productLine.ToUpper();
        }
        #endregion
        #region Filter Methods
        /// <summary>
        /// Returns true, meaning the install is filtered out, when InstallFilters.xml has a
        /// ProductLine element under its root and none of that element's children has text equal to
        /// this machine's product line. A missing file, no ProductLine element, a match, or any
        /// exception (for example malformed XML) gives false.
        /// </summary>
        internal bool IsPLFilteredOut()
        {
            try
            {
                // The filter file is looked up in the folder of the running executable.
                string strPath = Application.StartupPath + "\\InstallFilters.xml";
                if (File.Exists(strPath))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.Load(strPath);
                    // Only direct children of the root element are examined, so a ProductLine
                    // element nested deeper is ignored.
                    XmlNodeList childNodes = xmlDoc.DocumentElement.ChildNodes;
                    int iNode = childNodes.Count;

                    bool bNotFound = false;
                    for (int i = 0; i < iNode; i++)
                    {
                        XmlNode child = xmlDoc.DocumentElement.ChildNodes[i];
                        string strName = child.Name;
                        // Each ProductLine element resets bNotFound to true before its own
                        // children are checked, so with several such elements the last one decides
                        // the result.
                        if (strName == "ProductLine")
                        {
                            bNotFound = true;
                            // The WMI query runs once for every ProductLine element met.
                            string currpl = getProductLineFirst11FromWMI();
                            foreach (XmlNode productLine in child.ChildNodes)
                            {
                                // Exact comparison: the entry's text must match the upper-cased
                                // 11-character value character for character, including any
                                // whitespace around it.
                                if (productLine.InnerText == currpl)
                                {
                                    bNotFound = false;
                                }
                            }
                        }
                    }
                    // Example: entries "ABC" and "DEF" with a current product line of "DEF" set
                    // bNotFound back to false, so the result is false and the install goes ahead.
                    return bNotFound;
                }
            }
            catch { }
            // Reached when the file does not exist or when loading or reading it throws.
            return false;
        }

        /// <summary>
        /// True only when at least one process named GARRIRA and at least one named GARRIRA_Tasks
        /// are running at the same time. GetProcessesByName takes the name without ".exe" and
        /// returns an empty array when nothing matches.
        /// </summary>
        internal bool IsDORDALIOExecutingSP()
        {
            Process[] p = Process.GetProcessesByName("GARRIRA");
            if (p != null && p.Length > 0)
            {
                Process[] p_tasks = Process.GetProcessesByName("GARRIRA_Tasks");
                if (p_tasks != null && p_tasks.Length > 0)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Returns the Manufacturer property of the first Win32_ComputerSystem instance, or "" if
        /// the query fails or returns nothing. IsManufacturerFilteredOut uses the value.
        /// </summary>
        internal String GetManufacturer()
        {
            string strQuery = "Select Manufacturer from Win32_ComputerSystem";
            // No namespace is given, so the searcher uses the default WMI namespace, root\cimv2.
            ManagementObjectSearcher query = new ManagementObjectSearcher(strQuery);
            string strManufacturer = String.Empty;

            try
            {
                foreach (ManagementObject mgmtobject in query.Get())
                {
                    strManufacturer = (string)mgmtobject["Manufacturer"];
                    break;
                }
            }
            catch
            {
            }
            finally
            {
                // The searcher is disposed in finally, on both the success path and the failure
                // path.
                query.Dispose();
            }
            return strManufacturer;
        }

        /// <summary>
        /// Works like IsPLFilteredOut, but for Manufacturer elements and with a case-insensitive
        /// comparison. It returns true when a Manufacturer element exists and none of its non-empty
        /// children matches the WMI manufacturer. A missing file, no such element, a match, or an
        /// exception gives false.
        /// </summary>
        internal bool IsManufacturerFilteredOut()
        {
            try
            {
                string strPath = Application.StartupPath + "\\InstallFilters.xml";
                if (File.Exists(strPath))
                {
                    XmlDocument xmlDoc = new XmlDocument();
                    xmlDoc.Load(strPath);
                    XmlNodeList childNodes = xmlDoc.DocumentElement.ChildNodes;
                    int iNode = childNodes.Count;

                    bool bNotFound = false;
                    for (int i = 0; i < iNode; i++)
                    {
                        XmlNode child = xmlDoc.DocumentElement.ChildNodes[i];
                        string strName = child.Name;
                        if (strName == "Manufacturer")
                        {
                            // Queried once for every Manufacturer element; as with product lines,
                            // the last such element decides the result.
                            string currMan = GetManufacturer();
                            bNotFound = true;
                            // If WMI returns no manufacturer, no entry can match and bNotFound
                            // stays true, so the install is filtered out.
                            if (!String.IsNullOrEmpty(currMan))
                            {
                                foreach (XmlNode man in child.ChildNodes)
                                {
                                    string manText = man.InnerText;
                                    // Empty entries are skipped, so an empty child element never
                                    // matches an empty manufacturer.
                                    if (!String.IsNullOrEmpty(manText))
                                    {
                                        manText = manText.ToLower();
                                        // Both sides are lower-cased before comparing, so an entry
                                        // "acme" matches a WMI value "ACME".
                                        if (manText == currMan.ToLower())
                                        {
                                            bNotFound = false;
                                        }
                                    }
                                }
                            }
                        }
                    }
                    // Example: entries "Foo" and "Bar" with a manufacturer of "bar" match on the
                    // second entry, so the result is false.
                    return bNotFound;
                }
            }
            catch { }
            return false;
        }
        #endregion
        #region ASL methods
        /// <summary>
        /// Looks up strKey under the element for the current UI language in the embedded
        /// localization XML and returns its text. Any failure returns "", for example a missing
        /// resource, a missing language element or a missing key. There is no fallback to English
        /// text.
        /// </summary>
        internal string getResourceTranslation(string strKey)
        {
            try
            {
                // A newly created document has no child nodes, so the check below passes and the
                // embedded XML is parsed again on every call.
                document = new XmlDocument();
                if (document.ChildNodes.Count < 1)
                {
                    StreamReader sr = null;
                    // Manifest resource names take the form default namespace plus file name; this
                    // one must be embedded in the executing assembly under exactly this name.
                    using (Stream s = Assembly.GetExecutingAssembly().GetManifestResourceStream("InstallDORDALIO.Installer_Localize.xml"))
                    {
                        sr = new StreamReader(s);
                        document.LoadXml(sr.ReadToEnd());
                    }
                }
                // Builds a relative XPath from the document element, for example "fr-FR/Title"
                // when getAslLanguage returns "fr-FR" and the key is "Title". A null node throws
                // here, and the catch turns that into "".
                return document.DocumentElement.SelectSingleNode(getAslLanguage() + "/" + strKey).InnerText;
            }
            catch
            {
                return "";
            }
        }

        /// <summary>
        /// Maps the current UI culture to one of the locale element names in the localization XML.
        /// The mapping uses the first two letters of the culture name, with extra checks for
        /// Portuguese and Chinese. Unknown languages, names shorter than two characters and errors
        /// all give "en-US".
        /// </summary>
        internal string getAslLanguage()
        {
            try
            {
                CultureInfo ci = CultureInfo.CurrentUICulture;
                // Lower-casing lets the cases below and the full-name checks for "pt-br" and the
                // zh variants be written in lower case whatever casing the culture reports.
                string xmlLCode = ci.Name.ToLower();
                // The invariant culture has an empty Name, so it skips the switch and gets
                // "en-US".
                if (xmlLCode.Length > 1)
                {
                    string firstTwo = xmlLCode.Substring(0, 2);
                    switch (firstTwo)
                    {
                        case "ar":
                            return "ar-SA";
                        case "bg":
                            return "bg-BG";
                        // Catalan, Galician and Basque have no element of their own and share the
                        // Spanish one.
                        case "ca":
                            return "es-ES";
                        case "gl":
                            return "es-ES";
                        case "eu":
                            return "es-ES";
                        // Only "pt-br" gives Brazilian Portuguese; any other Portuguese culture,
                        // for example "pt-ao", gets "pt-PT".
                        case "pt":
                            {
                                if (xmlLCode == "pt-br")
                                    return "pt-BR";
                                else
                                    return "pt-PT";
                            }
                        case "cs":
                            return "cs-CZ";
                        case "da":
                            return "da-DK";
                        case "et":
                            return "et-EE";
                        case "nl":
                            return "nl-NL";
                        case "en":
                            return "en-US";
                        case "fi":
                            return "fi-FI";
                        case "fr":
                            return "fr-FR";
                        case "de":
                            return "de-DE";
                        case "el":
                            return "el-GR";
                        case "he":
                            return "he-IL";
                        case "hu":
                            return "hu-HU";
                        case "it":
                            return "it-IT";
                        case "ja":
                            return "ja-JP";
                        case "ko":
                            return "ko-KR";
                        case "lt":
                            return "lt-LT";
                        case "lv":
                            return "lv-LV";
                        // Every Norwegian code (nb, no, nn) maps to the same "nb-NO" element.
                        case "nb":
                            return "nb-NO";
                        case "no":
                            return "nb-NO";
                        case "nn":
                            return "nb-NO";
                        case "pl":
                            return "pl-PL";
                        case "ro":
                            return "ro-RO";
                        case "ru":
                            return "ru-RU";
                        case "sk":
                            return "sk-SK";
                        case "sl":
                            return "sl-SI";
                        case "sr":
                            return "sr-BA";
                        // Only the exact names "zh-cn", "zh-hk" and "zh-tw" are told apart; any
                        // other Chinese name, for example "zh-sg", falls through to "zh-CN".
                        case "zh":
                            {
                                if (xmlLCode == "zh-cn")
                                    return "zh-CN";
                                else if (xmlLCode == "zh-hk")
                                    return "zh-HK";
                                else if (xmlLCode == "zh-tw")
                                    return "zh-TW";
                                return "zh-CN";
                            }
                        case "es":
                            return "es-ES";
                        case "sv":
                            return "sv-SE";
                        case "th":
                            return "th-TH";
                        case "tr":
                            return "tr-TR";
                        case "uk":
                            return "uk-UA";
                        // Unlisted languages, for example "ga" or "vi", use English.
                        default:
                            return "en-US";
                    }
                }
                return "en-US";
            }
            catch 
            {
                return "en-US";
            }
        }
        #endregion
        #region HKLM_HPActiveSupport
        /// <summary>
        /// Writes strFam as the ProductLine value under the support key, creating the key if it is
        /// missing. A non-empty ProductLine already there is left as it is. Failures, including
        /// lack of write access to HKLM, are logged and not rethrown.
        /// </summary>
        internal void setPSGProductFamily(String strFam) //"103C_53307F"
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport", true);
                if (rk == null)
                {
                    // CreateSubKey returns a key handle, which is closed at once; the key is then
                    // reopened with write access through the same path as above.
                    Registry.LocalMachine.CreateSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport").Close();
                    rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport", true);
                }
                if (rk != null)
                {
                    // A missing value reads as "", which is treated the same as an empty one and
                    // gets overwritten. A value stored as a non-string type makes the cast throw,
                    // and that is logged below.
                    string pl = (string)rk.GetValue("ProductLine", "");
                    if (pl.Length < 1)
                    {
                        rk.SetValue("ProductLine", strFam);
                    }
                    else
                    {
                        strFam = pl;
                    }
                    rk.Close();
                }
            }
            catch (Exception ex)
            {
                // The message is logged on the shared install log and the caller gets no signal
                // that the write failed.
                Program.sbInstall.AppendLine("Exception in setPSGProductFamily: " + ex.Message);
            }
        }
        #endregion
        #region HKLM_Microsoft
        /// <summary>
        /// True as soon as the NDP\\v3.5 setup key exists in the selected registry view. No value
        /// inside the key is checked. An exception, for example from access rights, gives false.
        /// </summary>
        internal bool is35FrameworkInstalled()
        {
            try
            {
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("SOFTWARE\\" + str64RegPath + "Microsoft\\NET Framework Setup\\NDP\\v3.5");
                if (rk != null)
                    return true;
                else
                    return false;
            }
            catch { return false; }
        }
        #endregion
        #region HKLM_CPSS
        /// <summary>
        /// Fixed install folder under progFilesPath. It ends with a backslash so that file names
        /// can be appended directly, as in getResourcesPath and ShowMessengerInTaskBar.
        /// </summary>
        internal String getMainAppPath()
        {
            return (progFilesPath + "\\MellaDor\\IXVEVO Support Framework\\");
        }
        /// <summary>
        /// Relies on the trailing backslash from getMainAppPath, giving "...\\Resources" with no
        /// trailing separator.
        /// </summary>
        internal String getResourcesPath()
        {
            return (getMainAppPath() + "Resources");
        }
        /// <summary>
        /// Returns the Path value of the HPHC subkey, or null if the value is missing. The key
        /// itself must exist: if it is absent, OpenSubKey returns null and the exception from
        /// GetValue reaches the caller.
        /// </summary>
        internal String getHCAppPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC");
            Object path = rk.GetValue("Path");
            return (string)path;
        }
        /// <summary>
        /// Same as getHCAppPath, but reads Path from the support key itself and closes the handle
        /// before returning.
        /// </summary>
        internal String getHPTCAPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport");
            Object path = rk.GetValue("Path");
            rk.Close();
            return (string)path;
        }
        #endregion
        #region HKCU_International_Geo
        /// <summary>
        /// Reads the user's Nation value under the HKCU Geo key and converts it with the table
        /// below, for example "244" to "US" and "94" to "DE". An unknown number, a missing value or
        /// a missing key all give "".
        /// </summary>
        internal String getUserLocation()
        {
            string strCountryCode;
            try
            {
                RegistryKey rkuser = Registry.CurrentUser.OpenSubKey("Control Panel\\International\\Geo");
                Object strGeoID = rkuser.GetValue("Nation"); // map nation to iso-3166-1 alpha-2

                // A missing value gives null, and switching on null falls to the default case. A
                // value that is not a string makes the cast throw, and the catch handles it.
                switch ((string)strGeoID)
                {
                    case "3": strCountryCode = "AF"; break;
                    case "4": strCountryCode = "DZ"; break;
                    case "15": strCountryCode = "AI"; break;
                    case "2": strCountryCode = "AG"; break;
                    case "11": strCountryCode = "AR"; break;
                    case "7": strCountryCode = "AM"; break;
                    case "1": strCountryCode = "AW"; break;
                    case "12": strCountryCode = "AU"; break;
                    case "14": strCountryCode = "AT"; break;
                    case "5": strCountryCode = "AZ"; break;
                    case "22": strCountryCode = "BS"; break;
                    case "17": strCountryCode = "BH"; break;
                    case "23": strCountryCode = "BD"; break;
                    case "18": strCountryCode = "BB"; break;
                    case "29": strCountryCode = "BY"; break;
                    case "21": strCountryCode = "BE"; break;
                    case "24": strCountryCode = "BZ"; break;
                    case "20": strCountryCode = "BM"; break;
                    case "26": strCountryCode = "BO"; break;
                    case "25": strCountryCode = "BA"; break;
                    case "32": strCountryCode = "BR"; break;
                    case "35": strCountryCode = "BG"; break;
                    case "40": strCountryCode = "KH"; break;
                    case "39": strCountryCode = "CA"; break;
                    case "47": strCountryCode = "KY"; break;
                    case "46": strCountryCode = "CL"; break;
                    case "45": strCountryCode = "CN"; break;
                    case "135": strCountryCode = "CX"; break;
                    case "48": strCountryCode = "CC"; break;
                    case "51": strCountryCode = "CO"; break;
                    case "58": strCountryCode = "CK"; break;
                    case "54": strCountryCode = "CR"; break;
                    case "108": strCountryCode = "HR"; break;
                    case "59": strCountryCode = "CY"; break;
                    case "75": strCountryCode = "CZ"; break;
                    case "61": strCountryCode = "DK"; break;
                    case "63": strCountryCode = "DM"; break;
                    case "65": strCountryCode = "DO"; break;
                    case "66": strCountryCode = "EC"; break;
                    case "67": strCountryCode = "EG"; break;
                    case "72": strCountryCode = "SV"; break;
                    case "70": strCountryCode = "EE"; break;
                    case "78": strCountryCode = "FJ"; break;
                    case "77": strCountryCode = "FI"; break;
                    case "84": strCountryCode = "FR"; break;
                    case "76": strCountryCode = "GF"; break;
                    case "88": strCountryCode = "GE"; break;
                    case "94": strCountryCode = "DE"; break;
                    case "89": strCountryCode = "GH"; break;
                    case "98": strCountryCode = "GR"; break;
                    case "91": strCountryCode = "GD"; break;
                    case "96": strCountryCode = "GP"; break;
                    case "99": strCountryCode = "GT"; break;
                    case "101": strCountryCode = "GY"; break;
                    case "103": strCountryCode = "HT"; break;
                    case "106": strCountryCode = "HN"; break;
                    case "104": strCountryCode = "HK"; break;
                    case "109": strCountryCode = "HU"; break;
                    case "110": strCountryCode = "IS"; break;
                    case "113": strCountryCode = "IN"; break;
                    case "111": strCountryCode = "ID"; break;
                    case "121": strCountryCode = "IQ"; break;
                    case "68": strCountryCode = "IE"; break;
                    case "117": strCountryCode = "IL"; break;
                    case "118": strCountryCode = "IT"; break;
                    case "124": strCountryCode = "JM"; break;
                    case "122": strCountryCode = "JP"; break;
                    case "126": strCountryCode = "JO"; break;
                    case "137": strCountryCode = "KZ"; break;
                    case "129": strCountryCode = "KE"; break;
                    case "134": strCountryCode = "KR"; break;
                    case "136": strCountryCode = "KW"; break;
                    case "130": strCountryCode = "KG"; break;
                    case "140": strCountryCode = "LV"; break;
                    case "139": strCountryCode = "LB"; break;
                    case "141": strCountryCode = "LT"; break;
                    case "147": strCountryCode = "LU"; break;
                    case "151": strCountryCode = "MO"; break;
                    case "149": strCountryCode = "MG"; break;
                    case "167": strCountryCode = "MY"; break;
                    case "160": strCountryCode = "MU"; break;
                    case "166": strCountryCode = "MX"; break;
                    case "152": strCountryCode = "MD"; break;
                    case "158": strCountryCode = "MC"; break;
                    case "154": strCountryCode = "MN"; break;
                    case "155": strCountryCode = "MS"; break;
                    case "159": strCountryCode = "MA"; break;
                    case "176": strCountryCode = "NL"; break;
                    case "169": strCountryCode = "AN"; break;
                    case "170": strCountryCode = "NC"; break;
                    case "183": strCountryCode = "NZ"; break;
                    case "182": strCountryCode = "NI"; break;
                    case "175": strCountryCode = "NG"; break;
                    case "52": strCountryCode = "MP"; break;
                    case "177": strCountryCode = "NO"; break;
                    case "164": strCountryCode = "OM"; break;
                    case "190": strCountryCode = "PK"; break;
                    case "161498099": strCountryCode = "PS"; break;
                    case "192": strCountryCode = "PA"; break;
                    case "194": strCountryCode = "PG"; break;
                    case "185": strCountryCode = "PY"; break;
                    case "187": strCountryCode = "PE"; break;
                    case "201": strCountryCode = "PH"; break;
                    case "191": strCountryCode = "PL"; break;
                    case "193": strCountryCode = "PT"; break;
                    case "202": strCountryCode = "PR"; break;
                    case "197": strCountryCode = "QA"; break;
                    case "198": strCountryCode = "RE"; break;
                    case "200": strCountryCode = "RO"; break;
                    case "203": strCountryCode = "RU"; break;
                    case "218": strCountryCode = "LC"; break;
                    case "248": strCountryCode = "VC"; break;
                    case "259": strCountryCode = "WS"; break;
                    case "205": strCountryCode = "SA"; break;
                    case "215": strCountryCode = "SG"; break;
                    case "143": strCountryCode = "SK"; break;
                    case "212": strCountryCode = "SI"; break;
                    case "30": strCountryCode = "SB"; break;
                    case "209": strCountryCode = "ZA"; break;
                    case "217": strCountryCode = "ES"; break;
                    case "42": strCountryCode = "LK"; break;
                    case "181": strCountryCode = "SR"; break;
                    case "221": strCountryCode = "SE"; break;
                    case "223": strCountryCode = "CH"; break;
                    case "237": strCountryCode = "TW"; break;
                    case "228": strCountryCode = "TJ"; break;
                    case "227": strCountryCode = "TH"; break;
                    case "225": strCountryCode = "TT"; break;
                    case "234": strCountryCode = "TN"; break;
                    case "235": strCountryCode = "TR"; break;
                    case "238": strCountryCode = "TM"; break;
                    case "229": strCountryCode = "TC"; break;
                    case "241": strCountryCode = "UA"; break;
                    case "224": strCountryCode = "AE"; break;
                    case "242": strCountryCode = "GB"; break;
                    case "244": strCountryCode = "US"; break;
                    case "246": strCountryCode = "UY"; break;
                    case "247": strCountryCode = "UZ"; break;
                    case "174": strCountryCode = "VU"; break;
                    case "249": strCountryCode = "VE"; break;
                    case "251": strCountryCode = "VN"; break;
                    case "250": strCountryCode = "VG"; break;
                    case "252": strCountryCode = "VI"; break;
                    case "261": strCountryCode = "YE"; break;
                    default: strCountryCode = ""; break;
                }

            }
            catch
            {
                // Also covers a missing Geo key, where rkuser is null and GetValue throws.
                strCountryCode = "";
            }
            return strCountryCode;
        }
        #endregion
        #region HKLM Scheduling
        /// <summary>
        /// Returns the Frequency string from the HPHC subkey. It returns null when the key or the
        /// value is missing, or when reading fails.
        /// </summary>
        internal String getScheduleFrequency()
        {
            try
            {
                // The key is opened once to test that it exists and then opened again to read it.
                if (Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC") != null)
                {
                    RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC");
                    Object strVal = rkopt.GetValue("Frequency");
                    return (string)strVal;
                }
                else
                {
                    return null;
                }
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// True only when the support key has a TestInstall string of exactly "1". A missing key or
        /// value gives false, because the default is "0". A non-string value makes the cast throw,
        /// which also gives false.
        /// </summary>
        internal bool IsTestModeInstall()
        {
            try
            {
                RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport");
                if (rkopt != null)
                {
                    Object strVal = rkopt.GetValue("TestInstall", "0");
                    rkopt.Close();
                    string strValtest = (string)strVal;
                    if (strValtest == "1")
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        /// <summary>
        /// All three parts must hold: build at least 7600, major at least 6 and minor at least 1.
        /// For example version 6.1.7601 passes, while 6.0.6002 fails on the minor number.
        /// </summary>
        internal bool IsWindows7()
        {
            //DORDALIO6 is only supported for Win.7 and later
            if (Environment.OSVersion.Version.Build >= 7600 && Environment.OSVersion.Version.Major >= 6 && Environment.OSVersion.Version.Minor >= 1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Runs GARRIRA.exe from the install folder with /ShowTaskbar, blocks until it exits and
        /// returns its exit code. If the process cannot be started or waited on, it returns 2 after
        /// logging the error.
        /// </summary>
        internal int ShowMessengerInTaskBar()
        {
            try
            {
                Process process = new Process();

                ProcessStartInfo startInfo = new ProcessStartInfo();
                startInfo.FileName = getMainAppPath() + "GARRIRA.exe";
                startInfo.Arguments = "/ShowTaskbar";
                startInfo.WindowStyle = ProcessWindowStyle.Hidden;
                // Both settings ask for no visible window; the exe path is built from
                // getMainAppPath, so it depends on the fixed install folder existing under
                // progFilesPath.
                startInfo.CreateNoWindow = true;
                process.StartInfo = startInfo;
                process.Start();

                // Blocks the calling thread with no timeout, so a hung child also hangs the
                // installer at this point.
                process.WaitForExit();

                int exitCode = process.ExitCode;

                // The command and exit code are only logged after the child has exited. On failure
                // only the catch below writes to the log.
                Program.sbInstall.AppendLine("Executing: " + getMainAppPath() + "GARRIRA.exe /ShowTaskbar");
                Program.sbInstall.AppendLine("Exit Code: " + exitCode.ToString());
                Program.sbInstall.AppendLine("");

                return exitCode;
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("An Error occured: " + ex.Message);
                Program.sbInstall.AppendLine("");
                // The value 2 is returned for any exception, so callers cannot tell a launch
                // failure from a child that itself exited with 2.
                return 2;
            }
        }

        /// <summary>
        /// Frequency string from the GARRIRA Tune-up subkey. It returns "" when the key or the
        /// value is missing or when reading fails, for example when the value is not a string.
        /// </summary>
        internal String DORDALIOTuneupFrequency
        {
            get
            {
                string strFrequency = string.Empty;
                try
                {
                    // Opens the key twice, once to test that it exists and once to read it.
                    if (Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up") != null)
                    {
                        RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up");
                        Object val = rkopt.GetValue("Frequency", "");
                        strFrequency = (string)val;
                    }
                }
                catch
                {
                }
                return strFrequency;
            }
        }

        /// <summary>
        /// RunTime string from the same Tune-up subkey, with the same "" result on any miss or
        /// error.
        /// </summary>
        internal String DORDALIOTuneupRunTime
        {
            get
            {
                string strRunTime = string.Empty;
                try
                {
                    RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up");
                    if (rkopt != null)
                    {
                        Object val = rkopt.GetValue("RunTime", "");
                        strRunTime = (string)val;
                    }
                }
                catch
                {
                }
                return strRunTime;
            }
        }

        /// <summary>
        /// RunDay string from the Tune-up subkey. Like its two siblings it never returns null: a
        /// missing value reads as "".
        /// </summary>
        internal String DORDALIOTuneupRunDay
        {
            get
            {
                string strRunDay = string.Empty;
                try
                {
                    RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Tune-up");
                    if (rkopt != null)
                    {
                        Object val = rkopt.GetValue("RunDay", "");
                        strRunDay = (string)val;

                    }
                }
                catch
                {
                }
                return strRunDay;
            }
        }

        internal void disableHPUScheduler()
        {
            //workaround for HPUScheduler conflict
            try
            {
                // The flag is written only when isHPUInstalled finds a version newer than 4.0.0.0.
                if (isHPUInstalled())
                {
                    RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\IXVEVO Software Update", true);
                    if (rkopt != null)
                    {
                        // An int passed to SetValue is stored as a REG_DWORD. If the update key
                        // cannot be opened for writing, nothing is written, and any exception is
                        // swallowed.
                        rkopt.SetValue("never", 1);
                    }
                }
            }
            catch
            { }
        }

        internal bool isHPUInstalled()
        {
            try
            {
                RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\IXVEVO Software Update");
                if (rkopt != null)
                {
                    String strVer = (String)rkopt.GetValue("Version", "4.0.0.0");
                    Version hpuver = new Version(strVer);
                    if (hpuver > new Version(4, 0, 0, 0))
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }

        #endregion
        #region HKLM_HPActiveSupport_HPAsset
        /// <summary>
        /// Returns the Path value of the ActiveCheck key under the CPSS branch. The key must exist;
        /// if it does not, GetValue is called on null and the exception reaches the caller.
        /// </summary>
        internal String getActiveCheckPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\CPSS\\ActiveCheck");
            Object path = rk.GetValue("Path");
            return (string)path;

        }
        /// <summary>
        /// Same lookup for the HPAsset key under the CPSS branch, with the same requirement that
        /// the key exists.
        /// </summary>
        internal String getAssetAgentPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\CPSS\\HPAsset");
            Object path = rk.GetValue("Path");
            return (string)path;

        }
        /// <summary>
        /// Reads the same key and value as getHCAppPath, with the same behaviour when the key is
        /// missing.
        /// </summary>
        internal String getHealthCheckPath()
        {
            RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC");
            Object path = rk.GetValue("Path");
            return (string)path;

        }

        /// <summary>
        /// Reads and writes the SysID string on the support key. The getter returns "" when the key
        /// or value is missing or reading fails. The setter does nothing if the key cannot be
        /// opened for writing, because the exception is swallowed.
        /// </summary>
        internal String _SysID
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport");
                    if (rk != null)
                    {
                        Object oVal = rk.GetValue("SysID", "");
                        rk.Close();
                        return (string)oVal;
                    }
                    else
                    {
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
            set
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport", true);
                    rk.SetValue("SysID", value);
                    rk.Close();
                }
                catch 
                { 
                }
            }
        }
        /// <summary>
        /// NotifyTray string under the GARRIRA subkey; "" when the key or value is missing. The
        /// setter writes without creating the key, so it has no effect if GARRIRA does not exist.
        /// </summary>
        internal String NotifyTraySetting
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA");
                    if (rk != null)
                    {
                        Object oVal = rk.GetValue("NotifyTray", "");
                        return (string)oVal;
                    }
                    else
                    {
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
            set
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                    rk.SetValue("NotifyTray", value);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// NotifyPopup counterpart of NotifyTraySetting, with the same "" defaults and the same
        /// silent no-op when the GARRIRA key is missing.
        /// </summary>
        internal String NotifyPopupSetting
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA");
                    if (rk != null)
                    {
                        Object oVal = rk.GetValue("NotifyPopup", "");
                        return (string)oVal;
                    }
                    else
                    {
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
            set
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                    rk.SetValue("NotifyPopup", value);
                }
                catch
                {
                }
            }
        }
        /// <summary>
        /// Writes the language chosen by getAslLanguage, reached through Program.InstallSettings,
        /// as the Lang value of the HPHC key and logs it. There is no try block, so a missing HPHC
        /// key or a denied write throws to the caller and the log lines are not written.
        /// </summary>
        internal void setAslLanguage()
        {
            //e.g. fr-FR
            string aslLanguage = Program.InstallSettings.getAslLanguage();
            RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC", true);
            rkopt.SetValue("Lang", aslLanguage);
            Program.sbInstall.AppendLine("Setting Language Key: " + aslLanguage);
            Program.sbInstall.AppendLine("");
        }
        #endregion
        #region HKLM_HPActive_AssetAgt

        /// <summary>
        /// Product string from the support key, or "" when missing or unreadable.
        /// GetMSIInstallLocation uses it as an Uninstall subkey name.
        /// </summary>
        internal String ProductGuid
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport");
                    if (rk != null)
                    {
                        Object oVal = rk.GetValue("Product", "");
                        rk.Close();
                        return (string)oVal;
                    }
                    else
                    {
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
        }

        internal String GetMSIInstallLocation()
        {
            string strPath = string.Empty;
            try
            {
                // With an empty ProductGuid the path ends in "Uninstall\\", which opens the
                // Uninstall key itself; that key normally has no InstallSource value, so the
                // result stays "".
                RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "Microsoft\\Windows\\CurrentVersion\\Uninstall\\" + this.ProductGuid);
                if (rk != null)
                {
                    object product = rk.GetValue("InstallSource", "");
                    strPath = (String)product;
                }
            }
            catch
            {
            }
            return strPath;
        }
        #endregion
        #region HKLM_HPActiveSupport_GARRIRA

        /// <summary>
        /// Reads and writes ProductID on the support key, with the same "" defaults and silent
        /// setter failures as _SysID.
        /// </summary>
        internal String _ProductID
        {
            get
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport");
                    if (rk != null)
                    {
                        Object oVal = rk.GetValue("ProductID", "");
                        rk.Close();
                        return (string)oVal;
                    }
                    else
                    {
                        return "";
                    }
                }
                catch
                {
                    return "";
                }
            }
            set
            {
                try
                {
                    RegistryKey rk = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport", true);
                    rk.SetValue("ProductID", value);
                    rk.Close();
                }
                catch
                {
                }
            }
        }
        #endregion
        #region HKLM_HPActiveSupport_HPHC
        /// <summary>
        /// Returns the RunTime string from the HPHC subkey, or null when the key or value is
        /// missing or an error occurs. It follows the same two-open pattern as
        /// getScheduleFrequency.
        /// </summary>
        internal String getScheduleRunTime()
        {
            try
            {
                if (Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC") != null)
                {
                    RegistryKey rkopt = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC");
                    Object strVal = rkopt.GetValue("RunTime");
                    return (string)strVal;
                }
                else
                {
                    return null;
                }
            }
            catch
            {
                return null;
            }
        }
        /// <summary>
        /// Returns the Install string from the HPHC subkey, or "" (not null as in
        /// getScheduleRunTime) when the key or value is missing or reading fails.
        /// </summary>
        internal String getInstallSetting()
        {
            try
            {
                if (Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC") != null)
                {
                    Object o = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC").GetValue("Install", "");
                    return (string)o;
                }
                else
                {
                    return "";
                }
            }
            catch
            {
                return "";
            }
        }
        /// <summary>
        /// Converts the single Notify value under GARRIRA into the separate NotifyPopup and
        /// NotifyTray flags and then removes Notify. Running it again does nothing more, because
        /// Notify is gone and reads as "".
        /// </summary>
        internal void portNotifySettingsFromDORDALIO6()
        {
            try
            { 
            RegistryKey garriraKey = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
            if (garriraKey != null)
            {
                string notifyMode = (string)garriraKey.GetValue("Notify", "");
                // "0" turns on both flags, "1" only the tray, "2" only the popup, and any other
                // value neither. Flags that are not set here keep whatever value they already had.
                if (notifyMode == "0" || notifyMode == "2")
                {
                    garriraKey.SetValue("NotifyPopup", "1");
                }
                if (notifyMode == "0" || notifyMode == "1")
                {
                    garriraKey.SetValue("NotifyTray", "1");
                }
                // The false argument stops DeleteValue from throwing when Notify is already
                // absent.
                garriraKey.DeleteValue("Notify",false);
            }
            }
            catch { }
        }
        /// <summary>
        /// True only when the HPHC Send value is exactly "Yes", with that case. A missing key or
        /// value, any other text, or an error gives false.
        /// </summary>
        internal bool getHCSendSetting()
        {
            try
            {
                if (Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC") != null)
                {
                    Object o = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\HPHC").GetValue("Send");
                    string strSend = (string)o;
                    if (strSend == "Yes")
                        return true;
                    else
                        return false;
                }
                else
                {
                    return false;
                }
            }
            catch
            {
                return false;
            }
        }
        #endregion

        #region mmsb methods
        /// <summary>
        /// Writes PostOOBE under GARRIRA as "1" only when IsPreinstall is true and the install is
        /// silent, and as "0" otherwise. If the GARRIRA key is missing, the call on null throws and
        /// is swallowed, so nothing is written.
        /// </summary>
        internal void SetOOBEMode(bool isSilent)
        {
            try
            {
                string isOOBE = "0";
                // IsPreinstall is checked first and writes its own lines to the install log, even
                // when isSilent is false.
                if (this.IsPreinstall() && isSilent)
                {
                    isOOBE = "1";
                }
                RegistryKey garriraKey = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                garriraKey.SetValue("PostOOBE", isOOBE);
            }
            catch
            {
            }
        }
        /// <summary>
        /// Same as the overload above but ignores silence: PostOOBE is "1" whenever IsPreinstall is
        /// true.
        /// </summary>
        internal void SetOOBEMode()
        {

            try
            {
                string isOOBE = "0";
                if (this.IsPreinstall())
                {
                    isOOBE = "1";
                }
                RegistryKey garriraKey = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA", true);
                garriraKey.SetValue("PostOOBE", isOOBE);
            }
            catch
            {
            }
        }

        /// <summary>
        /// Tests for a fixed SysWOW64 file on drive C. It is independent of is64Bit and the
        /// environment variable, and gives false when Windows is installed elsewhere.
        /// </summary>
        internal bool is64BitSystem()
        {
            if (System.IO.File.Exists(@"c:\windows\SysWOW64\rundll32.exe"))
                return true;
            else
                return false;
        }

        /// <summary>
        /// True when the Setup\\State key has a non-empty ImageState other than
        /// IMAGE_STATE_COMPLETE, that is, while the image is still in setup. A missing key, an
        /// empty value, the complete state or an exception gives false.
        /// </summary>
        internal bool IsPreinstall()
        {
            try
            {
                Program.sbInstall.AppendLine("IsPreinstall: Checking if presintall mode");
                // The native path is tried first, and the Wow6432Node path is used only when the
                // first open returns null.
                string regStatePath = "Software\\Microsoft\\Windows\\CurrentVersion\\Setup\\State";
                RegistryKey stateKey = Registry.LocalMachine.OpenSubKey(regStatePath);
                if (stateKey == null)
                {
                    regStatePath = "Software\\Wow6432Node\\Microsoft\\Windows\\CurrentVersion\\Setup\\State";
                    stateKey = Registry.LocalMachine.OpenSubKey(regStatePath);
                }
                if (stateKey == null)
                {
                    Program.sbInstall.AppendLine(stateKey + " key is null, returning false");
                    return false;
                }
                // A missing value defaults to "" and lands in the false branch below.
                string imagestate = (string)stateKey.GetValue("ImageState", "");
                if (!String.IsNullOrEmpty(imagestate))
                {
                    Program.sbInstall.AppendLine(stateKey + " key is present, ImageState=" + imagestate );                    
                    // Example: "IMAGE_STATE_COMPLETE" gives false; any other non-empty text gives
                    // true.
                    if (imagestate == "IMAGE_STATE_COMPLETE")
                        return false;
                    else
                        return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                Program.sbInstall.AppendLine("Exception in IsPreinstall: " + ex.Message);
                return false;
            }
        }
        /// <summary>
        /// Registers UrlProtocol under HKCR so that opening a URL with that scheme runs exePath. It
        /// then writes the warning and elevation keys under HKLM, and repeats them under
        /// Wow6432Node when is64Bit is true. The first exception stops the remaining steps and is
        /// logged, and keys written before it stay in place.
        /// </summary>
        public void RegisterUrlProtocol(string UrlProtocol, string exePath)
        {
            try
            {
                // Opening the key with write access first reuses an existing registration; only if
                // it is absent is the key created.
                RegistryKey protocolKey = Registry.ClassesRoot.OpenSubKey(UrlProtocol, true);
                if (protocolKey == null)
                {
                    protocolKey = Registry.ClassesRoot.CreateSubKey(UrlProtocol);
                }
                //set registry keys for proper addressing of the hpsafocus protocol
                protocolKey.SetValue("", "URL: " + UrlProtocol + " Protocol");
                // An empty "URL Protocol" value is what makes Windows treat this key as a URL
                // scheme handler.
                protocolKey.SetValue("URL Protocol", "");
                protocolKey = protocolKey.CreateSubKey(@"shell\open\command");
                // The exe path and %1 are both quoted, so the whole URL reaches the program as one
                // argument even when either contains spaces.
                protocolKey.SetValue("", "\"" + exePath + "\" \"%1\"");

                // protocolKey now refers to the shell\\open\\command subkey, so that handle is the
                // one closed here.
                if (protocolKey != null)
                {
                    protocolKey.Close();
                }

                //Keep the Open File Warning Dialog
                enableOpenWarning("Software\\Microsoft\\Internet Explorer\\ProtocolExecute\\"+UrlProtocol);
                // The 32-bit view gets its own copy on 64-bit systems, so that 32-bit and 64-bit
                // readers of these keys see the same setting.
                if (is64Bit)
                    enableOpenWarning("Software\\Wow6432Node\\Microsoft\\Internet Explorer\\ProtocolExecute\\" + UrlProtocol);

                //Ask the user before a low-rights page launches the program
                setElevationPolicy("Software\\Microsoft\\Internet Explorer\\Low Rights\\ElevationPolicy\\4DDD5300-D063-473A-9D82-96B009619DA5", exePath);
                // The elevation policy entry is mirrored into the 32-bit view in the same way; the
                // key name is a fixed identifier shared by both views.
                if (is64Bit)
                    setElevationPolicy("Software\\Wow6432Node\\Microsoft\\Internet Explorer\\Low Rights\\ElevationPolicy\\4DDD5300-D063-473A-9D82-96B009619DA5", exePath);
            }
            catch(Exception ex)
            {
                Program.sbInstall.AppendLine("RegisterUrlProtocol error: " + ex.Message);
            }
        }
        /// <summary>
        /// Sets WarnOnOpen to DWORD 1 under regPath in HKLM, creating the key if needed. There is
        /// no try block, so failures go to RegisterUrlProtocol's catch.
        /// </summary>
        private void enableOpenWarning(string regPath)
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(regPath, true);
            if (key == null)
            {
                key = Registry.LocalMachine.CreateSubKey(regPath);
            }
            key.SetValue("WarnOnOpen", 1, RegistryValueKind.DWord);
        }

        /// <summary>
        /// Creates or opens an elevation policy key and writes the program's file name, its folder
        /// and a Policy DWORD of 2. Exceptions reach RegisterUrlProtocol's catch.
        /// </summary>
        private void setElevationPolicy(string regPath, string exePath)
        {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(regPath, true);
            if (key == null)
            {
                key = Registry.LocalMachine.CreateSubKey(regPath);
            }
            // Splits at the last backslash. For example "C:\\Apps\\Tool\\run.exe" gives AppName
            // "run.exe" and AppPath "C:\\Apps\\Tool". A path with no backslash makes the second
            // Substring throw, because LastIndexOf returns -1.
            string name = exePath.Substring(exePath.LastIndexOf(@"\") + 1);
            string path = exePath.Substring(0, exePath.LastIndexOf(@"\"));
            key.SetValue("AppName", name);
            key.SetValue("AppPath", path);
            key.SetValue("Policy", 2, RegistryValueKind.DWord);
        }
        #endregion
    }
}
