/*
 * Keeps the local disclaimer files in step with a server copy. isDisclaimerUpdateNeeded fetches
 * the server's GARRIRA_Disc.xml into serverXml and compares its DiscVersion with the version
 * HelperMethods reports. When the server is newer, loadDisclaimerXml reads the local index, and
 * buildUpdateList queues every server entry that is missing locally or has a higher version.
 * downloadDisclaimers then fetches each queued entry as a .cab, unpacks it and saves the server
 * index as the new local one. The calls must run in that order, because each step reads fields the
 * step before it filled.
 */
using System;
using System.IO;
using System.Xml;
using System.Net;
using Microsoft.Win32;

namespace FenraNix
{
    internal class DisclaimerDownloader
    {
        /// <summary>
        /// Server DiscVersion, set by isDisclaimerUpdateNeeded.
        /// </summary>
        private Version serVer;
        /// <summary>
        /// Server index filled by isDisclaimerUpdateNeeded; buildServerList reads it without a null
        /// check, so that method has to run first. After every update is unpacked, it is saved over
        /// the local index.
        /// </summary>
        private XmlDocument serverXml;
        /// <summary>
        /// Local index; stays an empty document when the file cannot be loaded, which gives an
        /// empty local list.
        /// </summary>
        private XmlDocument localXml;
        private String serverLocation;
        /// <summary>
        /// Disclaimer entries from the local and server index, filled by buildLocalList and
        /// buildServerList.
        /// </summary>
        private System.Collections.ArrayList localResources = new System.Collections.ArrayList();
        private System.Collections.ArrayList serverResources = new System.Collections.ArrayList();
        /// <summary>
        /// Names, without extension, of cabs to fetch; verifyList gets one entry per cab found on
        /// disk after download, and the two counts are compared.
        /// </summary>
        private System.Collections.ArrayList updateList = new System.Collections.ArrayList();
        private System.Collections.ArrayList verifyList = new System.Collections.ArrayList();

        public DisclaimerDownloader()
        {
            // Every download URL is this base plus "/" and a file name, so X.cab comes from the
            // server host, product family and release folder that HelperMethods supply.
            serverLocation = "http://" + HelperMethods.getACServer() + "/HPApps/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() + "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }

        internal void loadDisclaimerXml()
        {
            string discFile = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\GARRIRA_Disc.xml";
            localXml = new XmlDocument();
            try
            {
                // A missing or malformed file is swallowed, leaving an empty document, so
                // buildLocalList finds no entries and every server disclaimer gets queued.
                localXml.Load(discFile);
            }
            catch { }
        }

        private void buildServerList()
        {
            // Get server resources version and build update list
            XmlNodeList disclaimerNodes = serverXml.SelectNodes("/GARRIRA_Disc/Disclaimer");

            foreach (XmlNode Node in disclaimerNodes)
            {
                // An entry without a Name or Version child throws here and aborts the whole build;
                // only the name is filtered.
                string name = Node["Name"].InnerText;
                // Empty names, and names holding a character not allowed in file names such as '/'
                // or '\\', are dropped because the name becomes part of a local file path.
                if (!isPlainFileName(name))
                    continue;
                Version version = new Version(Node["Version"].InnerText);
                Disclaimer newDisc = new Disclaimer(name, version);
                serverResources.Add(newDisc);
            }
        }

        private static bool isPlainFileName(string name)
        {
            return !String.IsNullOrEmpty(name) && name.IndexOfAny(Path.GetInvalidFileNameChars()) < 0;
        }

        private void buildLocalList()
        {
            //load local disclaimers into array
            try
            {
                // The try covers the whole loop, so a bad entry stops reading but keeps entries
                // already added; a null localXml is caught too, and the list stays empty.
                XmlNodeList disclaimerNodes = localXml.SelectNodes("/GARRIRA_Disc/Disclaimer");
                foreach (XmlNode Node in disclaimerNodes)
                {
                    string name = Node["Name"].InnerText;
                    Version version = new Version(Node["Version"].InnerText);
                    Disclaimer newDisc = new Disclaimer(name, version);
                    localResources.Add(newDisc);
                }
            }
            catch { }   
        }
        //Builds custom Resource objects to download items that fail version check between server and local
        internal void buildUpdateList()
        {
            buildLocalList();

            buildServerList();
            // Example: server A 1.2 against local A 1.1 is queued, server B with no local B is
            // queued, and server C 1.0 against local C 1.0 is skipped.
            for (int i = 0; i <= serverResources.Count - 1; i++)
            {
                string seName = ((Disclaimer)serverResources[i]).Name;
                Version seVersion = ((Disclaimer)serverResources[i]).Version;
                bool foundIn = false;
                for (int j = 0; j <= localResources.Count - 1; j++)
                {
                    // Names match case-sensitively, and only the first local match decides.
                    if (seName.Equals(((Disclaimer)localResources[j]).Name))
                    {
                        foundIn = true;
                        if (seVersion > ((Disclaimer)localResources[j]).Version)  //Build download list for server versions greater than local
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

        //Checks Resource version of local and server, build update list for function call
        internal bool isDisclaimerUpdateNeeded()
        {
            //Retrieve local version
            var locVer = HelperMethods.getDisclaimerVersion();

            string serverXMLname = "GARRIRA_Disc.xml";
            string url = serverLocation + "/" + serverXMLname;
            using (WebClient client = new WebClient())
            {
                client.Proxy = WebRequest.DefaultWebProxy;
                client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                client.Encoding = System.Text.Encoding.UTF8;  //this is very important....
                client.DownloadString(url);
            }
            //Query server for resource version in XML document
            serverXml = new XmlDocument();
            // Load fetches the URL itself and parses it into serverXml.
            serverXml.Load(url);
            // A missing DiscVersion node throws, and the exception reaches the caller.
            serVer = new Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_Disc/DiscVersion").InnerText);
            // Version compares part by part, so 3.2 against 3.1.9 returns true, while an equal
            // version returns false.
            if (serVer > locVer)   //Server is newer - not equal
                return true;
            else
                return false;//Server is not newer
        }

        internal bool downloadDisclaimers()
        {
            // Each name maps to <name>.cab in Resources\Disc; success is judged by the file being
            // present, not by the return value of getDisclaimerFromServer.
            for (int i = 0; i < updateList.Count; i++)
            {
                String resName = updateList[i].ToString();
                getDisclaimerFromServer(resName + ".cab");
                if (File.Exists(IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\" + resName + ".cab"))
                    verifyList.Add("true");
            }
            // Unpacking starts only if every queued cab is on disk; with an empty update list both
            // counts are 0, so the server index is still saved and true is returned.
            if (verifyList.Count == updateList.Count)
            {
                bool unpacked = true;
                for (int i = 0; i < updateList.Count; i++)
                {
                    String resName = updateList[i].ToString();
                    // The call stands before &&, so every cab is still unpacked and deleted after
                    // an earlier failure; unpacked only remembers that one failed.
                    unpacked = unzipDisclaimer(resName) && unpacked;
                    removeZip(resName);
                }
                // On any failure the local index keeps its old versions, so a later
                // buildUpdateList queues the same entries again.
                if (!unpacked)
                    return false;
                //update local copy of resource xml
                //take us out of any memory leak situation
                localXml = null;
                // Saving the server index makes its versions the baseline for the next comparison.
                serverXml.Save(IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\GARRIRA_Disc.xml");
                return true;
            }
            else
                return false;
        }

        /// <summary>
        /// Any exception gives false instead of propagating.
        /// </summary>
        internal bool getDisclaimerFromServer(String strFile)
        {
            try
            {
                string localPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\" + strFile;

                //server settings
                String url = serverLocation + "/" + strFile;
                //download file from server
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.DownloadFile(url, localPath);
                }
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        internal bool unzipDisclaimer(String resName)
        {
            var path = HelperMethods.getHealthCheckPath();
            var exepath = path + "Tools" + "\\";
            var zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\" + resName + ".cab";

            string unzipSource = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\" + resName + ".cab" + "\"";
            string unzipDestination = "\"" + IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc" + "\"";
            // -qq keeps unzip quiet and -d names the target folder; both paths are quoted so
            // spaces in MainAppPath survive.
            string arg = "-qq " + unzipSource + " -d " + unzipDestination;

            // unzip.exe runs only when HelperMethods.isFileSigned accepts the cab; otherwise
            // nothing is extracted and false is returned.
            if (HelperMethods.isFileSigned(zipPath))
            {
                var startInfo = new System.Diagnostics.ProcessStartInfo();
                startInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                startInfo.Arguments = arg;
                startInfo.FileName = exepath + "unzip.exe";

                System.Diagnostics.Process myProc = new System.Diagnostics.Process();
                myProc.StartInfo = startInfo;
                myProc.Start();
                // Waiting lets removeZip delete the cab afterwards; true is returned whatever exit
                // code unzip gives.
                myProc.WaitForExit();
                return true;
            }
            return false;
        }
        internal void removeZip(String resName)
        {
            var zipPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "Resources\\Disc\\" + resName + ".cab";
            // File.Delete does not throw when the file is already gone.
            File.Delete(zipPath);
        }
    }
}
