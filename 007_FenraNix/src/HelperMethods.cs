using System;
using System.IO;
using System.Diagnostics;
using System.Collections;
using System.Xml;
using System.Net;
using System.Management;

using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.Common.AppProperties;
using Microsoft.Win32;

using App = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon;

namespace FenraNix
{
    class HelperMethods
    {
        /// <summary>
        /// Cache for getSupportedLanguages: once it holds any locale, later calls return this same
        /// list without probing the server again; it is public and mutable, so changes made by any
        /// caller are seen by all.
        /// </summary>
        public static ArrayList installedLanguages = new ArrayList();

        #region process-relative methods
        /// <summary>
        /// Blocks the caller until the started program exits; a failure to start, such as a bad
        /// path, is swallowed, so the caller cannot tell whether anything ran.
        /// </summary>
        internal static void runProcess(string path, string args)
        {
            try
            {
                ProcessStartInfo psi = new ProcessStartInfo();
                psi.FileName = path;
                psi.Arguments = args;
                Process p = new Process();
                p.StartInfo = psi;
                p.Start();
                p.WaitForExit();
            }
            catch { }
        }
        #endregion

        #region file-relative methods

        /// <summary>
        /// Sends a HEAD request with the current user's default credentials and returns true only
        /// on status 200; GetResponse throws WebException for error statuses such as 404, which
        /// yields false, while a malformed URL raises a non-WebException from WebRequest.Create
        /// that is not caught here.
        /// </summary>
        internal static bool HTTPFileExists(string filename)
        {
            try
            {
                WebRequest request = WebRequest.Create(filename);
                request.Method = "HEAD";
                request.Credentials = System.Net.CredentialCache.DefaultCredentials;
                using (HttpWebResponse response = (HttpWebResponse)request.GetResponse())
                {
                    bool exists = false;
                    if (response.StatusCode == HttpStatusCode.OK)
                        exists = true;
                    response.Close();
                    return exists;
                }
            }
            catch (WebException)
            {
                return false;
            }
        }

        #endregion

        #region language-relative methods

        /// <summary>
        /// Enumerates the machine's MUI UI language subkeys, or only en-US when they can't be read,
        /// and keeps each locale whose localize_&lt;locale&gt;.cab answers on the server. For
        /// example, with en-US and de-DE installed and only the en-US cab present, the result is
        /// ["en-US"] and only en-US folders are created. If no locale answers, the cache stays
        /// empty and the next call probes again.
        /// </summary>
        internal static ArrayList getSupportedLanguages()
        {
            // The URL is built before the cache check, so the three registry reads run on every
            // call, and a missing ProductLine or ConfigVersion key throws even when the cache is
            // already filled.
            string dlServerPath = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
            if (installedLanguages.Count > 0)
                return installedLanguages;
            
            string[] languages;
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("SYSTEM\\CurrentControlSet\\Control\\MUI\\UILanguages");
                languages = rKey.GetSubKeyNames(); 

            }
            catch 
            {
                // Also covers a missing key: OpenSubKey then returns null and GetSubKeyNames
                // throws, which lands here.
                string[] lang = { "en-US" }; languages = lang;
            }
            for (int i = 0; i < languages.Length; i++)
            {
                bool linkFlag = false;
                string topPath = Environment.GetEnvironmentVariable("systemroot");
                string locale = languages[i];
                string myHttpWebRequestPath = dlServerPath + "/Translations/" + locale + "/localize_" + locale + ".cab";
                HttpWebRequest myHttpWebRequest = (HttpWebRequest)WebRequest.Create(myHttpWebRequestPath);
                myHttpWebRequest.KeepAlive = false;
                // Timeout is in milliseconds, so an unresponsive server costs up to about 3
                // seconds per locale.
                myHttpWebRequest.Timeout = 3000;
                
                try
                {
                    using (HttpWebResponse myHttpWebResponse = (HttpWebResponse)myHttpWebRequest.GetResponse())
                    {
                        // Any response that doesn't throw counts as present; error status codes
                        // raise WebException, which leaves linkFlag false.
                        linkFlag = true;
                        installedLanguages.Add(locale); 
                        myHttpWebResponse.Close();
                    }//using
                }
                catch (WebException){}
                if (linkFlag)
                {
                    // Prepares both the app's translation folder and the system Help\Oem folder
                    // for the locale; CreateDirectory does nothing when a folder already exists.
                    Directory.CreateDirectory(App.MainAppPath + "Resources\\Translations\\" + locale);
                    Directory.CreateDirectory(topPath + "\\Help\\Oem\\" + locale);
                }
            }//for
            return installedLanguages;
        }


        #endregion

        #region hasversion-relative methods

        /// <summary>
        /// A missing key throws NullReferenceException, a missing value returns null, and a
        /// non-string value throws InvalidCastException.
        /// </summary>
        internal static string getProductFamily()
        {
            RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo");
            object rValue = rKey.GetValue("ProductLine");

            return (string)rValue;
        }

        internal static System.Version getResourceVersion()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA");
                object rValue = rKey.GetValue("ResourceVersion");

                return new System.Version((string)rValue);
            }
            catch { return new System.Version("0.0.0.0"); }
        }

        /// <summary>
        /// Opens the key writable and stores "1"; a missing key or lack of write access is
        /// swallowed silently.
        /// </summary>
        internal static void setHASUpdated()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA", true);
                rKey.SetValue("InitHelpUpdater", "1");
            }
            catch { }
        }

        internal static void setResourceVersion(string strVersion)
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA", true);
                rKey.SetValue("ResourceVersion", strVersion);
            }
            catch { }
        }

        /// <summary>
        /// Same fallback as getResourceVersion; WarrantyDownloader compares the server's
        /// WarrantyVersion against this value.
        /// </summary>
        internal static System.Version getWarrantyVersion()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA");
                object rValue = rKey.GetValue("WarrantyVersion");

                return new System.Version((string)rValue);
            }
            catch { return new System.Version("0.0.0.0"); }
        }

        /// <summary>
        /// Reads the version from the disclaimer XML in the app folder rather than the registry;
        /// with XmlResolver null no external DTD or entities are fetched, and a missing file,
        /// missing DiscVersion node or bad text all yield 0.0.0.0.
        /// </summary>
        internal static System.Version getDisclaimerVersion()
        {
            try
            {
                string mainPath = App.MainAppPath;
                string discPath = mainPath + "Resources\\Disc\\GARRIRA_Disc.xml";
                XmlDocument xdoc = new XmlDocument();
                xdoc.XmlResolver = null;
                xdoc.Load(discPath);
                return new System.Version(xdoc.DocumentElement.SelectSingleNode("/GARRIRA_Disc/DiscVersion").InnerText);
            }
            catch { return new System.Version("0.0.0.0"); }
        }

        internal static void setWarrantyVersion(string strVersion)
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA", true);
                rKey.SetValue("WarrantyVersion", strVersion);
            }
            catch { }
        }

        /// <summary>
        /// Writes an empty-string value named "&lt;name&gt;_&lt;locale&gt;", e.g. "Intro_de-DE",
        /// under the OEM Titles key for that locale. When opening fails (absent key gives null and
        /// SetValue throws), it creates the key and writes again; that second attempt is unguarded,
        /// so an access failure there propagates.
        /// </summary>
        internal static void setTopicTitle(string locale, string name)
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\\Microsoft\\Assistance\\Client\\1.0\\Namespaces\\OEM\\" + locale + "\\Titles", true);
                rKey.SetValue(name + "_" + locale, "");
            }
            catch
            {
                RegistryKey rKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\\Microsoft\\Assistance\\Client\\1.0\\Namespaces\\OEM\\" + locale + "\\Titles");
                rKey.SetValue(name + "_" + locale, "");
            }
        }

        internal static System.Version getHASVersion()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA");
                object rValue = rKey.GetValue("HASVersion");

                return new System.Version((string)rValue);
            }
            catch { return new System.Version("0.0.0.0");  }
        }

        internal static void setHASVersion(string strVersion)
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA", true);
                rKey.SetValue("HASVersion", strVersion);
            }
            catch { }
        }

        #endregion

        #region miscellaneous methods

        /// <summary>
        /// Both unzipCab methods append "Tools\\" directly, so this path must end with a separator.
        /// </summary>
        internal static string getHealthCheckPath()
        {
            return App.HCAppPath;
        }

        /// <summary>
        /// Unlike the other setters this writes under the CurrentUser hive and has no try, so a
        /// missing key throws NullReferenceException.
        /// </summary>
        internal static void setReload()
        {
            RegistryKey rKey = Registry.CurrentUser.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA", true);
            rKey.SetValue("Reload", "1");
        }

        /// <summary>
        /// On failure returns an empty string, and callers then build URLs with an empty host part.
        /// </summary>
        internal static string getACServer()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\CPSS");
                object rValue = rKey.GetValue("ServerName");
                return (string)rValue;
            }
            catch { return ""; }
        }

        /// <summary>
        /// No try: a missing key throws, a missing value returns null.
        /// </summary>
        internal static string getGARRIRARelease()
        {
            RegistryKey rKey = Registry.LocalMachine.OpenSubKey("Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA");
            object rValue = rKey.GetValue("ConfigVersion");

            return (string)rValue;
        }

        internal static string getLang()
        {
            return IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Locale;
        }

        /// <summary>
        /// Both unzipCab methods run the extractor only when this returns true.
        /// </summary>
        internal static bool isFileSigned(string fileName)
        {
            return IXVEVO.SupportFramework.Common.Security.Validation.VerifyHPSignature(fileName);
        }

        /// <summary>
        /// Reads the singleton Win32_OperatingSystem instance ("=@") through WMI and matches
        /// "vista" anywhere in its Name, ignoring case.
        /// </summary>
        internal static bool checkVista()
        {
            ManagementScope ms = new ManagementScope("\\\\.\\root\\cimv2");
            ManagementObject os = new ManagementObject(ms, new ManagementPath("Win32_OperatingSystem=@"), new ObjectGetOptions());
            string windows = os["Name"].ToString();
            if (windows.ToLower().IndexOf("vista") != -1)
                return true;
            else
                return false;
        }

        /// <summary>
        /// Its only effect is setting the InitHelpUpdater flag through setHASUpdated.
        /// </summary>
        internal static void endHelpUpd()
        {
            setHASUpdated();
        }

        internal static void setCustomH1SInfo(Resource res)
        {
            try
            {
                string key = @"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\";
                if (res.IsHomepage)
                    key += "mshelp://help/?id=home";
                else if (res.IsEscalationPage)
                    key += "mshelp://help/?id=escalation";
                
                if(res.IsHomepage || res.IsEscalationPage)
                {
                    RegistryKey rKey;
                    rKey = Registry.LocalMachine.CreateSubKey(key);
                    rKey.SetValue("RedirectURL", res.RedirectURL);
                    rKey.SetValue("CSS", res.CSS);
                }
            }
            catch (Exception)
            {

            }
        }
        #endregion
    }//main class
}
