/*
 * Brings local help content up to the server's version. The server XML lists resources by name and
 * version; a resource is queued when it is missing locally or newer on the server, then downloaded
 * as per-language cabs, script cabs or image cabs, each extracted only if its signature checks
 * out. Calls must run in order: loadLearnXml, isLearnUpdateNeeded (fills serverXml and serVer),
 * buildUpdateList, downloadResources. Every download step sets the shared bFailed flag on error,
 * and then downloadResources leaves the stored HASVersion and local XML untouched so the next run
 * retries everything.
 */
using System;
using System.Collections;
using System.Net;
using System.Management;
using System.Diagnostics;
using System.IO;
using System.Xml;
using Microsoft.Win32;

using IXVEVO.SupportFramework.Common;
using App=IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon;


namespace FenraNix
{
    class LearnDownloader
    {
        /// <summary>
        /// Resources parsed from the local and server XML; updateList receives the server entries
        /// that need downloading. The lists are never cleared, so calling buildUpdateList twice
        /// appends duplicates.
        /// </summary>
        ArrayList localResources = new ArrayList();
        ArrayList serverResources = new ArrayList();
        ArrayList updateList = new ArrayList();
        ArrayList verifyList = new ArrayList();
        /// <summary>
        /// Server HASVersion, set by isLearnUpdateNeeded and written to the registry by
        /// downloadResources.
        /// </summary>
        System.Version serVer;
        XmlDocument serverXml;
        XmlDocument localXml;
        string serverLocation;
        /// <summary>
        /// Set by any failed close, download, signature check or extraction; once true it stays
        /// true for this instance.
        /// </summary>
        bool bFailed = false;

        
        /// <summary>
        /// The base URL is fixed at construction; a missing ProductLine or ConfigVersion key makes
        /// the constructor throw.
        /// </summary>
        public LearnDownloader()
        {
            serverLocation = "http://" + HelperMethods.getACServer() +
                                   "/BelvoRio/OnlineDiag/ActiveCheck/" + HelperMethods.getProductFamily() +
                                   "/" + HelperMethods.getGARRIRARelease() + "/GARRIRA";
        }


        #region LearnMethods

        /// <summary>
        /// A missing or malformed file is swallowed, leaving an empty document, so buildLocalList
        /// finds no nodes and every server resource is treated as new.
        /// </summary>
        internal void loadLearnXml()
        {
            string file = App.MainAppPath + "Resources\\GARRIRA_H1S.xml";
            localXml = new XmlDocument();
            localXml.XmlResolver = null;
            try { localXml.Load(file); }
            catch { }
        }


        /// <summary>
        /// No try: a Resource node without Name or Version, or with bad version text, throws out of
        /// buildUpdateList. Script "1" gives true, "0" false, and an absent GARRIRAImage becomes
        /// "". Needs serverXml from isLearnUpdateNeeded.
        /// </summary>
        private void buildServerList()
        {
            XmlNodeList nl = serverXml.SelectNodes("/GARRIRA_H1S/Resource");
            string name; System.Version version; Resource res;
            
            foreach (XmlNode node in nl)
            {
                name = node["Name"].InnerText;
                version = new System.Version(node["Version"].InnerText);
                res = new Resource(name, version);
                res.GARRIRAImage = node["GARRIRAImage"]==null?"":node["GARRIRAImage"].InnerText;
                res.IsScript = node["Script"] == null ? false : Convert.ToBoolean(Convert.ToInt32(node["Script"].InnerText));
                serverResources.Add(res);
            }
        }


        /// <summary>
        /// Same parsing as the server side, but an error stops the loop and keeps the resources
        /// already added.
        /// </summary>
        private void buildLocalList()
        {
            try
            {
                XmlNodeList nl = localXml.SelectNodes("/GARRIRA_H1S/Resource");
                string name; System.Version version; Resource res;

                foreach (XmlNode node in nl)
                {
                    name = node["Name"].InnerText;
                    version = new System.Version(node["Version"].InnerText);
                    res = new Resource(name, version);
                    res.GARRIRAImage = node["GARRIRAImage"]==null?"":node["GARRIRAImage"].InnerText;
                    res.IsScript = node["Script"]==null?false:Convert.ToBoolean(Convert.ToInt32(node["Script"].InnerText));
                    localResources.Add(res);
                }

            }//try
            catch { }
        }


        internal void buildUpdateList()
        {
            buildLocalList();
            buildServerList();
            addHomepage();
            addEscalation();

            for (int i = 0; i < serverResources.Count; i++)
            {
                string sName = ((Resource)serverResources[i]).Name;
                System.Version sVersion = ((Resource)serverResources[i]).Version;
                string sImageName = ((Resource)serverResources[i]).GARRIRAImage;
                bool bFlagFound = false;

                for (int j = 0; j < localResources.Count; j++)
                {
                    if (sName.Equals(((Resource)localResources[j]).Name))
                    {
                        bFlagFound = true;
                        if (sVersion > ((Resource)localResources[j]).Version)
                        {
                            updateList.Add(serverResources[i]);
                        }
                        break;
                    }

                }
                if (!bFlagFound)
                {
                    updateList.Add(serverResources[i]);
                }

            }
        }


        /// <summary>
        /// Returns true only when the server HASVersion is strictly greater than the registry one.
        /// Network or parse errors propagate to the caller. serverXml and serVer are set whatever
        /// the result.
        /// </summary>
        internal bool isLearnUpdateNeeded()
        {
            System.Version hasver = HelperMethods.getHASVersion();
            string fileName = "GARRIRA_H1S.xml";
            string url = serverLocation + "/HAS/" + fileName;

            using (WebClient client = new WebClient())
            {
                client.Proxy = WebRequest.DefaultWebProxy;
                client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                client.Encoding = System.Text.Encoding.UTF8;
                // The result is discarded; an unreachable server throws WebException here before
                // the XML is loaded.
                client.DownloadString(url);
            }

            serverXml = new XmlDocument(); serverXml.XmlResolver = null; serverXml.Load(url);
            
            serVer = new System.Version(serverXml.DocumentElement.SelectSingleNode("/GARRIRA_H1S/HASVersion").InnerText);

            if (serVer > hasver)
                return true;
            
            return false;
        }


        /// <summary>
        /// Downloads each queued resource and its image. When anything was downloaded on a
        /// non-Vista system it sets InitHelpUpdater, even if other parts failed. Only when bFailed
        /// is still false does it commit: stores serVer, saves the server XML as the new local copy
        /// and copies it, overwriting, into the Windows help OEM scripts folder.
        /// </summary>
        internal void downloadResources()
        {
            string sWindowsDir = Environment.GetEnvironmentVariable("windir");
            bool isVista = HelperMethods.checkVista();
            bool bDownloaded = false;
            for (int i = 0; i < updateList.Count; i++)
            {
                string name = ((Resource)updateList[i]).Name;
                string image = ((Resource)updateList[i]).GARRIRAImage;
                // Once any getH1SFromServer call returns true, bDownloaded stays true for the rest
                // of the loop.
                bDownloaded = getH1SFromServer(name, (Resource)updateList[i]) ? true : bDownloaded;
                // Called even when the image name is empty; downloadImage does not count a failure
                // in that case.
                downloadImage(image);
            }
            if (!isVista && bDownloaded) { HelperMethods.endHelpUpd(); }
            if (bFailed) { return; }    //keep the old version and index, so the next run tries again
            // Later methods that need the local XML require loadLearnXml to run again.
            localXml = null;
            HelperMethods.setHASVersion(serVer.ToString());
            serverXml.Save(App.MainAppPath + "Resources\\GARRIRA_H1S.xml");
            File.Copy(App.MainAppPath + "Resources\\GARRIRA_H1S.xml", sWindowsDir + "\\help\\oem\\scripts\\GARRIRA_H1S.xml", true);
        }


        /// <summary>
        /// Closes HelpPane first and gives up with bFailed if that fails. Script resources get one
        /// language-independent cab through downloadScript, and the result is then false. Other
        /// resources loop over supported languages: for "Intro" and de-DE the target is
        /// %SystemRoot%\Help\OEM\de-DE\Intro_de-DE.cab, fetched from .../HAS/de-DE/Intro_de-DE.cab,
        /// or from .../HAS/de-DE/Intro.cab when HEAD fails.
        /// </summary>
        internal bool getH1SFromServer(string strFile, Resource res)
        {
            if(!closeHelpPane()) { bFailed = true; return false; }
            bool bDownloaded = false; string topPath = ""; string sLang = ""; string cabExt = ""; string destpath = ""; string downloadpath = "";
                      
            ArrayList langlist = HelperMethods.getSupportedLanguages();

            if (res.IsScript)
            {
                downloadScript(strFile);
            }
            else
            {
                for (int i = 0; i < langlist.Count; i++)
                {
                    try
                    {
                        topPath = Environment.GetEnvironmentVariable("SystemRoot"); sLang = langlist[i].ToString(); 
                        cabExt = "_" + sLang + ".cab"; destpath = topPath + "\\Help\\OEM\\" + sLang + "\\" + strFile + cabExt;
                        // Skips the locale if the built path leaves its OEM folder, e.g. when the
                        // name contains "..\\".
                        if (!isPathInFolder(topPath + "\\Help\\OEM\\" + sLang, destpath)) { continue; }
                        downloadpath = serverLocation + "/HAS/" + sLang + "/" + strFile + cabExt;

                        if(!HelperMethods.HTTPFileExists(downloadpath))
                        {
                            downloadpath = serverLocation + "/HAS/" + sLang + "/" + strFile + ".cab";
                        }

                        using (WebClient client = new WebClient())
                        {
                            client.Proxy = WebRequest.DefaultWebProxy;
                            client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                            // DownloadFile overwrites an existing file; the cab is extracted into
                            // its own folder and then deleted.
                            client.DownloadFile(downloadpath, destpath);
                            unzipCab(destpath);
                            HelperMethods.setTopicTitle(sLang, strFile);
                            HelperMethods.setCustomH1SInfo(res);
                            removeZip(destpath);
                            bDownloaded = true;
                        }
                    }
                    catch (Exception)
                    {
                        // Any error in the locale branch retries with the en-US cab, even when the
                        // failing locale was en-US. This path does not call setCustomH1SInfo, and
                        // its own failure sets bFailed.
                        try
                        {
                            using (WebClient client = new WebClient())
                            {
                                cabExt = "_en-US.cab";
                                destpath = topPath + "\\Help\\OEM\\en-US\\" + strFile + cabExt;
                                if (!isPathInFolder(topPath + "\\Help\\OEM\\en-US", destpath)) { continue; }
                                downloadpath = serverLocation + "/HAS/en-US/" + strFile + cabExt;

                                if (!HelperMethods.HTTPFileExists(downloadpath))
                                {
                                    downloadpath = serverLocation + "/HAS/en-US/" + strFile + ".cab";
                                }

                                client.DownloadFile(downloadpath, destpath);
                                unzipCab(destpath);
                                HelperMethods.setTopicTitle("en-US", strFile);
                                removeZip(destpath);
                                bDownloaded = true;
                            }
                        }
                        catch { bFailed = true; }
                    }
                }//for
            }
            return bDownloaded;
        }


        /// <summary>
        /// Kills each running HelpPane process and waits 2 seconds after each kill; with none
        /// running it returns true at once, and any error, such as denied access, returns false.
        /// </summary>
        private bool closeHelpPane()
        {
            try
            {
                Process[] helpPaneList = Process.GetProcessesByName("HelpPane");
                foreach (Process p in helpPaneList)
                {
                    p.Kill();
                    System.Threading.Thread.Sleep(2000);
                }
            }
            catch { return false; }
            return true;
        }


        /// <summary>
        /// Scripts go to %SystemRoot%\Help\OEM\scripts as &lt;name&gt;.cab, one file for all
        /// languages; any error sets bFailed.
        /// </summary>
        internal void downloadScript(string strFile)
        {
            string topPath = "";
            string cabExt = "";
            string destpath = "";
            string downloadpath = "";
            try
            {
                topPath = Environment.GetEnvironmentVariable("SystemRoot");
                cabExt = ".cab";
                destpath = topPath + "\\Help\\OEM\\scripts\\" + strFile + cabExt;
                if (!isPathInFolder(topPath + "\\Help\\OEM\\scripts", destpath)) { return; }
                downloadpath = serverLocation + "/HAS/scripts/" + strFile + cabExt;
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.DownloadFile(downloadpath, destpath);
                    unzipCab(destpath);
                    removeZip(destpath);
                }
            }
            catch { bFailed = true; }
        }


        /// <summary>
        /// Images go to the app's Resources\images folder as &lt;name&gt;.cab; an error with an
        /// empty name does not set bFailed.
        /// </summary>
        internal void downloadImage(string name)
        {
            try
            {
                string destpath = App.MainAppPath + "Resources\\images\\" + name + ".cab";
                if (!isPathInFolder(App.MainAppPath + "Resources\\images", destpath)) { return; }
                string downloadpath = serverLocation + "/images/" + name + ".cab";
                using (WebClient client = new WebClient())
                {
                    client.Proxy = WebRequest.DefaultWebProxy;
                    client.Proxy.Credentials = CredentialCache.DefaultCredentials;
                    client.DownloadFile(downloadpath, destpath);
                    unzipCab(destpath);
                    removeZip(destpath);
                }
            }
            catch (Exception)
            {
                if (name != "") { bFailed = true; }
            }
        }

        /// <summary>
        /// Extracts into the cab's own folder. For C:\W\Help\OEM\de-DE\Intro_de-DE.cab the
        /// arguments become -qq "C:\W\Help\OEM\de-DE\Intro_de-DE.cab" -d "C:\W\Help\OEM\de-DE". The
        /// tool runs hidden and is waited for, but its exit code is not checked. An unsigned file
        /// is not extracted and sets bFailed. The path must contain a backslash, or Substring
        /// throws.
        /// </summary>
        internal void unzipCab(string path)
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
            }
            else { bFailed = true; }
        }

        /// <summary>
        /// Callers run this after unzipCab whether or not the signature passed, so unsigned cabs
        /// are deleted as well.
        /// </summary>
        internal void removeZip(string path)
        {
            File.Delete(path);
        }

        /// <summary>
        /// Both paths are normalized and the folder gets one trailing separator, so C:\OEM\de does
        /// not match C:\OEM\de-DE\x while C:\OEM\de\x.cab does; comparison ignores case.
        /// </summary>
        private static bool isPathInFolder(string folder, string path)
        {
            string baseDir = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(baseDir, StringComparison.OrdinalIgnoreCase);
        }

        #endregion

        /// <summary>
        /// The local and server Homepage nodes are parsed independently; a missing node or a
        /// missing Name, Version, RedirectURL or CSS child skips that side only.
        /// </summary>
        private void addHomepage()
        {
            try
            {
                XmlNode node = localXml.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource res = new Resource(name, version);
                res.GARRIRAImage = "";
                res.RedirectURL = node["RedirectURL"].InnerText;
                res.CSS = node["CSS"].InnerText;
                res.IsHomepage = true;
                localResources.Add(res);
            }
            catch { }
            try
            {
                XmlNode node = serverXml.SelectSingleNode("/GARRIRA_H1S/Homepage");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource res = new Resource(name, version);
                res.GARRIRAImage = "";
                res.RedirectURL = node["RedirectURL"].InnerText;
                res.CSS = node["CSS"].InnerText;
                res.IsHomepage = true;
                serverResources.Add(res);
            }
            catch { }
        }

        /// <summary>
        /// Same as addHomepage, except the server side tolerates missing RedirectURL and CSS and
        /// leaves them null.
        /// </summary>
        private void addEscalation()
        {
            try
            {
                XmlNode node = localXml.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource res = new Resource(name, version);
                res.GARRIRAImage = "";
                res.RedirectURL = node["RedirectURL"].InnerText;
                res.CSS = node["CSS"].InnerText;
                res.IsEscalationPage = true;
                localResources.Add(res);
            }
            catch { }
            try
            {
                XmlNode node = serverXml.SelectSingleNode("/GARRIRA_H1S/Escalation");
                string name = node["Name"].InnerText;
                System.Version version = new System.Version(node["Version"].InnerText);
                Resource res = new Resource(name, version);
                res.GARRIRAImage = "";
                // A null RedirectURL or CSS later makes setCustomH1SInfo throw inside its own
                // catch.
                if (node["RedirectURL"] != null) { res.RedirectURL = node["RedirectURL"].InnerText; }
                if (node["CSS"] != null) { res.CSS = node["CSS"].InnerText; }
                res.IsEscalationPage = true;
                serverResources.Add(res);
            }
            catch { }
        }

    }//main class
}
