/*
 * Updates the application's resource modules, their translations and the config package from a
 * server copy. isResourceUpdateNeeded loads the server's GARRIRA_Resources.xml, or a path named in
 * a registry value, into serverXml and compares its ResourceVersion with the local one. If the
 * server is newer, loadLocalXml and buildUpdateList queue the entries that are missing locally or
 * older. downloadResources then fetches each .cab, ends processes named in the entry's DepKill
 * attribute, unpacks it with unzip.exe and saves the server index locally. downloadTranslations
 * and downloadConfig reuse serverLocation, and downloadConfig also writes the serVer value read by
 * isResourceUpdateNeeded, so that method must run first.
 */
using System;
using System.IO;
using System.Xml;
using System.Net;
using Microsoft.Win32;

namespace FenraNix
{
    internal class ResourceDownloader
    {
        
        /// <summary>
        /// ResourceVersion of the server index; downloadConfig stores it as the local resource
        /// version.
        /// </summary>
        private Version serVer;
        /// <summary>
        /// Server index set by isResourceUpdateNeeded; buildServerList, EndChildProcs and
        /// downloadResources all read it.
        /// </summary>
        private XmlDocument serverXml;
        /// <summary>
        /// Local index; an empty document when loading fails, which means no local entries.
        /// </summary>
        private XmlDocument localXml;
        private String serverLocation;
        /// <summary>
        /// Resource entries from the local and server index, filled by buildLocalList and
        /// buildServerList.
        /// </summary>
        private System.Collections.ArrayList localResources = new System.Collections.ArrayList();
        private System.Collections.ArrayList serverResources = new System.Collections.ArrayList();
        /// <summary>
        /// Names, without extension, of cabs to fetch; verifyList gets one entry per cab present
        /// after download.
        /// </summary>
        private System.Collections.ArrayList updateList = new System.Collections.ArrayList();
        private System.Collections.ArrayList verifyList = new System.Collections.ArrayList();

        public ResourceDownloader()
        {
            // Every download URL is this base plus a relative path, e.g. base +
            // "/Translations/<locale>/localize_<locale>.cab" for translations.
            serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }
        
        public bool downloadedSuccessfully()
        {
            // Before downloadResources has run both lists are empty, so this returns true.
            return verifyList.Count == updateList.Count;
        }

        //downloads all resources that are flagged for download
        internal bool downloadResources()
        {
            // Each name maps to <name>.cab directly in Resources; presence on disk, not the return
            // value of getResourceFromServer, counts as success.
            for (int i = 0; i < updateList.Count; i++)
            {
                String resName = updateList[i].ToString();
                getResourceFromServer(resName + ".cab");
                if (File.Exists(IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\" + resName + ".cab"))
                    verifyList.Add("true");
            }
            // Unpacking begins only when every queued cab exists; an empty update list gives 0 ==
            // 0, saves the server index and returns true.
            if (verifyList.Count == updateList.Count)
            {
                bool unpacked = true;
                for (int i = 0; i < updateList.Count; i++)
                {
                    String resName = updateList[i].ToString();
                    // Runs before each unzip, so the processes listed for that resource are ended
                    // before its files are extracted.
                    EndChildProcs(resName);
                    // The call stands before &&, so the remaining cabs are still processed after a
                    // failure; unpacked only records that one failed.
                    unpacked = unzipResource(resName) && unpacked;
                    removeZip(resName);
                }
                // On any failure the local index keeps its old versions, so a later run queues the
                // same entries again.
                if (!unpacked)
                    return false;

                //update local copy of resource xml
                //take us out of any memory leak situation
                localXml = null;
                // The saved server index becomes the baseline for the next buildUpdateList.
                serverXml.Save(IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\GARRIRA_Resources.xml");
                return true;
            }
            else
                return false;
        }

        private void EndChildProcs(string name)
        {
            try
            {
                XmlNode node = null;
                // Searches Name elements of Resource children of the root and keeps the first
                // whose text equals the name exactly.
                foreach (XmlNode candidate in serverXml.DocumentElement.SelectNodes("Resource/Name"))
                {
                    if (candidate.InnerText == name)
                    {
                        node = candidate;
                        break;
                    }
                }
                if (node != null)
                {
                    // DepKill is read as an attribute of the Name element, not of Resource.
                    XmlAttribute depKill = node.Attributes["DepKill"];
                    if (depKill != null)
                    {
                        // Example: DepKill="a.exe, b.exe" runs taskkill /F /IM "a.exe" and then
                        // taskkill /F /IM "b.exe"; each piece is trimmed and stripped of quotes
                        // before it is wrapped in new ones.
                        string[] procs = depKill.Value.Split(',');
                        for (int i = 0; i < procs.Length; i++)
                        {
                            System.Diagnostics.Process p1 = new System.Diagnostics.Process();
                            p1.StartInfo.FileName = "taskkill";
                            p1.StartInfo.Arguments = "/F /IM \"" + procs[i].Trim().Replace("\"", "") + "\"";
                            p1.Start();
                            // Each taskkill finishes before the next starts; any exception,
                            // including a missing serverXml, is swallowed and the unpack goes on.
                            p1.WaitForExit();
                        }
                    }

                }
            }
            catch { }
        }

        internal void downloadConfig()
        {
            try
            {
                // Fetched to Resources\GARRIRA_Config.cab, the same path unzipResource and
                // removeZip build for the name GARRIRA_Config.
                string Config = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\GARRIRA_Config.cab";
                string url = serverLocation + "/GARRIRA_Config.cab";
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.DownloadFile(url, Config);
                }
                //unzip new config cab
                bool unpacked = unzipResource("GARRIRA_Config");
                removeZip("GARRIRA_Config");
                // An unsigned cab leaves the resource version and reload flag untouched.
                if (!unpacked)
                    return;
                // Needs serVer from isResourceUpdateNeeded; without it this throws and the catch
                // below swallows it.
                HelperMethods.setResourceVersion(serVer.ToString());
                HelperMethods.setReload();
            }
            catch (Exception) { }
        }
        //Builds custom Resource objects to download items that fail version check between server and local
        internal void buildUpdateList()
        {
            buildLocalList();
            buildServerList();
            // Example: server A 1.2 against local A 1.1 is queued, an unmatched server B is
            // queued, and server C 1.0 against local C 1.0 is skipped.
            for (int i = 0; i < serverResources.Count; i++)
            {
                string seName = ((Resource)serverResources[i]).Name;
                Version seVersion = ((Resource)serverResources[i]).Version;
                bool foundIn = false;
                for (int j = 0; j < localResources.Count; j++)
                {
                    // Names match case-sensitively, and only the first local match decides.
                    if (seName.Equals(((Resource)localResources[j]).Name))
                    {
                        foundIn = true;
                        if (seVersion > ((Resource)localResources[j]).Version)
                        {
                            updateList.Add(seName);
                            break;
                        }
                        else
                            break;
                    }
                }
                if (!foundIn)
                {
                    updateList.Add(seName);
                }
            }
        }

        private void buildServerList()
        {
            // Get server resources version and build update list
            XmlNodeList resourceNodes = serverXml.SelectNodes("/GARRIRA_Resources/Resource");

            foreach (XmlNode Node in resourceNodes)
            {
                // An entry without a Name or Version child throws and aborts the whole build.
                string name = Node["Name"].InnerText;
                // Empty names, and names with a character not allowed in file names such as '/' or
                // '\\', are skipped because the name becomes part of a local path.
                if (!isPlainFileName(name))
                    continue;
                Version version = new Version(Node["Version"].InnerText);
                serverResources.Add(new Resource(name, version));
            }
        }

        private static bool isPlainFileName(string name)
        {
            return !String.IsNullOrEmpty(name) && name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
        }

        private void buildLocalList()
        {
            //load local resources into array
            try
            {
                // The try covers the whole loop: a bad entry stops reading but keeps entries
                // already added, and a null localXml leaves the list empty.
                XmlNodeList resourceNodes = localXml.SelectNodes("/GARRIRA_Resources/Resource");
                foreach (XmlNode Node in resourceNodes)
                {
                    string name = Node["Name"].InnerText;
                    Version version = new Version(Node["Version"].InnerText);
                    localResources.Add(new Resource(name, version));
                }
            }
            catch { }   //no local resources exist
        }

        internal void loadLocalXml()
        {
            string resFile = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\GARRIRA_Resources.xml";
            localXml = new XmlDocument();
            try
            {
                // A missing or malformed file leaves an empty document, so every server resource
                // gets queued.
                localXml.Load(resFile);
            }
            catch { }
        }

        internal bool getResourceFromServer(String strFile)
        {
            try
            {
                string localPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\" + strFile;

                //server settings
                String url = serverLocation + "/" + strFile;
                //download file from server
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    // Any exception gives false instead of propagating.
                    client.DownloadFile(url, localPath);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        //Checks Resource version of local and server, build update list for function call
        internal bool isResourceUpdateNeeded()
        {
            //Retrieve local version
            var locVer = HelperMethods.getResourceVersion();

            string serverXMLname = "GARRIRA_Resources.xml";

            //check for test GARRIRA_Resources XML on role account registry key
            string garriraReg = "Software\\" + IXVEVO.SupportFramework.Common.AppProperties.SharedCommon.Set64BitPath() + "MellaDor\\ZalneTo\\GARRIRA";

            // OpenSubKey returns null when the key is absent, so the next line then throws and the
            // exception reaches the caller.
            RegistryKey rkGARRIRA = Registry.LocalMachine.OpenSubKey(garriraReg);
            string rVal = (string)rkGARRIRA.GetValue("test_GARRIRA_Resources", "");
            string serverXMLpath;
            // A missing value yields the default "", which selects the server URL; any other value
            // is loaded directly as the index location.
            if (rVal == "")
            {
                serverXMLpath = serverLocation + "/" + serverXMLname;
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.Encoding = System.Text.Encoding.UTF8;  //this is very important....
                    client.DownloadString(serverXMLpath);
                }
            }

            else
                serverXMLpath = rVal;

            //Query server for resource version in XML document
            serverXml = new XmlDocument();
            // Load fetches and parses the chosen location into serverXml.
            serverXml.Load(serverXMLpath);
            // A missing ResourceVersion node throws to the caller.
            serVer = new Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_Resources/ResourceVersion").InnerText);
            // Version compares part by part, e.g. 5.0 against 4.9.9 returns true, while an equal
            // version returns false.
            if (serVer > locVer)   //Server is newer - not equal
                return true;
            else
                return false;//Server is not newer


        }

        //Unzips downloaded file to appropriate location; false when it is not signed
        internal bool unzipResource(String resName)
        {
            var path = HelperMethods.getHealthCheckPath();
            var exepath = path + "Tools" + "\\";
            var zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources" + "\\" + resName + ".cab";

            string unzipSource = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\" + resName + ".cab" + "\"";
            string unzipDestination = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources" + "\"";

            // -qq keeps unzip quiet and -d names Resources as the target; paths are quoted for
            // spaces.
            string arg = "-qq " + unzipSource + " -d " + unzipDestination;
            // unzip.exe runs only when HelperMethods.isFileSigned accepts the cab; otherwise
            // nothing is extracted.
            if (HelperMethods.isFileSigned(zipPath))
            {
                var startInfo = new System.Diagnostics.ProcessStartInfo();
                startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = exepath + "unzip.exe";

                System.Diagnostics.Process myProc = new System.Diagnostics.Process();
                myProc.StartInfo = startInfo;
                myProc.Start();
                // Waiting lets removeZip delete the cab afterwards; the exit code of unzip is not
                // checked.
                myProc.WaitForExit();
                return true;
            }
            return false;
        }

        internal void removeZip(String resName)
        {
            var zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources" + "\\" + resName + ".cab";
            // File.Delete does not throw when the file is already gone.
            File.Delete(zipPath);
        }

        //Retrieves all supported translations  from localized_locale.cab file
        internal bool downloadTranslations()
        {
            // An empty locale list skips the loop and returns true.
            System.Collections.ArrayList locales = HelperMethods.getSupportedLanguages();
            for (int i = 0; i < locales.Count; i++)
            {
                try
                {
                    string locale = locales[i].ToString();
                    // Each locale uses its own folder, Resources\Translations\<locale>, for both
                    // the cab and its extracted files.
                    string destPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab";
                    string srcPath = serverLocation + "/Translations/" + locales[i] + "/localize_" + locales[i] + ".cab";

                    using (WebClient client = new WebClient())
                    {
                        client.Proxy = WebRequest.DefaultWebProxy;
                        client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                        client.DownloadFile(srcPath, destPath);
                        bool unpacked = unzipTranslation(locale);
                        removeTranslationZip(locale);
                        // The first unsigned cab or exception ends the method with false, and
                        // later locales are not processed.
                        if (!unpacked)
                            return false;
                    }
                }
                catch (Exception)
                {
                    return false;
                }
            }
            return true;
        }
        //Unzips All localize_locale.cab files to appropriate location during resource update; false when not signed
        internal bool unzipTranslation(string locale)
        {
            var path = HelperMethods.getHealthCheckPath();
            var exepath = path + "Tools" + "\\";
            var zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab";

            string unzipSource = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab" + "\"";
            string unzipDestination = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Translations\\" + locale + "\"";

            string arg = "-qq " + unzipSource + " -d " + unzipDestination;
            // Extraction happens only when HelperMethods.isFileSigned accepts the cab; the output
            // goes into the locale's folder.
            if (HelperMethods.isFileSigned(zipPath))
            {
                var startInfo = new System.Diagnostics.ProcessStartInfo();
                startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = exepath + "unzip.exe";

                System.Diagnostics.Process myProc = new System.Diagnostics.Process();
                myProc.StartInfo = startInfo;
                myProc.Start();
                myProc.WaitForExit();
                // Returns true once unzip exits, whatever its exit code.
                return true;
            }
            return false;
        }
        internal void removeTranslationZip(string locale)
        {
            string zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Translations\\" + locale + "\\localize_" + locale + ".cab";
            // File.Delete does not throw when the file is already gone.
            File.Delete(zipPath);
        }

        // Provides a fix for resource locking in modules that were updated
        internal void runResourceEXE()
        {
            try
            {
                string resEXE = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Resource.exe";
                // Passes no arguments; any exception from starting Resource.exe is swallowed.
                HelperMethods.runProcess(resEXE, "");
            }
            catch { }
        }
    }
}
