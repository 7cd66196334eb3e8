/*
 * Updates warranty content when the server's warranty version is newer than the one in the
 * registry. isWarrantyUpdateNeeded must run first, because it loads the server XML and sets
 * serVer. downloadWarranty then fetches one cab into the app's Warranty folder, extracts it if its
 * signature checks out, deletes it, and records the new version only after extraction ran, so a
 * failed run is retried next time.
 */
using System;
using System.Collections;
using System.Net;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Microsoft.Win32;

using IXVEVO.SupportFramework.Common;
using App = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon;


namespace FenraNix
{
    class WarrantyDownloader
    {
        ArrayList localResources = new ArrayList();
        ArrayList serverResources = new ArrayList();
        ArrayList updateList = new ArrayList();
        ArrayList verifyList = new ArrayList();
        System.Version serVer;
        XmlDocument serverXml;
        XmlDocument localXml;
        string serverLocation;


        public WarrantyDownloader()
        {
            serverLocation = "http://" + HelperMethods.getACServer() +
                                    "/BelvoRio/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() +
                                    "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }


        #region WarrantyMethods

        /// <summary>
        /// Returns true only when the server's /Warranty/GARRIRA_Warranty/WarrantyVersion is
        /// strictly greater than the registry value, which falls back to 0.0.0.0. Network and parse
        /// errors propagate.
        /// </summary>
        internal bool isWarrantyUpdateNeeded()
        {
            System.Version warver = HelperMethods.getWarrantyVersion();
            string fileName = "GARRIRA_Warranty.xml";
            string url = serverLocation + "/" + fileName;

            using (WebClient client = new WebClient())
            {
                client.Proxy = WebRequest.DefaultWebProxy;
                client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                client.Encoding = System.Text.Encoding.UTF8;
                // The result is discarded; an unreachable server throws here before the XML is
                // loaded.
                client.DownloadString(url);
            }

            serverXml = new XmlDocument(); serverXml.XmlResolver = null; serverXml.Load(url);

            serVer = new System.Version(serverXml.DocumentElement.SelectSingleNode("/Warranty/GARRIRA_Warranty/WarrantyVersion").InnerText);

            if (serVer > warver)
                return true;

            return false;
        }


        /// <summary>
        /// Every error is swallowed. If serVer was never set, ToString throws inside the try and no
        /// version is stored.
        /// </summary>
        internal void downloadWarranty()
        {
            try
            {
                string cabPath = App.MainAppPath + "Warranty\\" + "BRIVAZA.cab";
                string url = serverLocation + "/" + "BRIVAZA.cab";
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.DownloadFile(url, cabPath);
                    bool unpacked = unzipCab(cabPath);
                    // Deleted before the result is checked, so an unsigned cab does not stay in
                    // the Warranty folder.
                    removeZip(cabPath);
                    if (!unpacked)
                        return;
                }

                HelperMethods.setWarrantyVersion(serVer.ToString());
            }
            catch (Exception)
            {
            }
        }


        /// <summary>
        /// Same extraction as LearnDownloader.unzipCab, but it reports the outcome: true once the
        /// signed cab's extractor has exited, whatever its exit code, and false for an unsigned
        /// file.
        /// </summary>
        internal bool unzipCab(string path)
        {
            string healthCheckPath = HelperMethods.getHealthCheckPath();
            string toolPath = healthCheckPath + "Tools\\";
            String destdir = "\"" + path.Substring(0, path.LastIndexOf("\\")) + "\"";
            string args = "-qq \"" + path + "\" -d " + destdir;

            if (HelperMethods.isFileSigned(path))
            {
                ProcessStartInfo processInf = new ProcessStartInfo { WindowStyle = ProcessWindowStyle.Hidden, Arguments = args, FileName = toolPath + "unzip.exe" };
                Process p = new Process { StartInfo = processInf };
                p.Start();
                p.WaitForExit();
                return true;
            }
            return false;
        }

        internal void removeZip(string path)
        {
            File.Delete(path);
        }
        #endregion

    }//main class
}
