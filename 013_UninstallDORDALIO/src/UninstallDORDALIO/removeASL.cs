/*
 * Removes the suite's Start Menu shortcuts and its Health Check Run entry for all users.
 * deleteShortCuts reads shortcut names from an XML resource, builds each path from the common
 * Programs folder that getStartUpPath returns, and deletes the .lnk files that exist.
 * deleteRunKeys clears the scheduler value from the native and 32-bit Run keys. Failures are
 * swallowed, and deleteShortCuts reports them only through its return value.
 */
using System;
using System.IO;
using Microsoft.Win32;
using System.Xml;
using UninstallDORDALIO.Properties;

namespace UninstallDORDALIO
{
    static class removeASL
    {
        internal static int deleteShortCuts()
        {
            try
            {
                XmlDocument xDoc = new XmlDocument();
                // A null XmlResolver stops the parser from fetching any external resource while
                // loading.
                xDoc.XmlResolver = null;
                xDoc.LoadXml(Resources.ASLInstallLoc.ToString());

                // Get args in their corresponding language ...
                Tasks.getAslLanguage();

                // Paths take the form <Common Programs>\IXVEVO\<name>.lnk, so a node text PC Check
                // gives IXVEVO\PC Check.lnk under that folder.
                string startMenuFolder = getStartUpPath() + "\\IXVEVO\\";
                // The four sections are processed in this order. If one is missing from the
                // resource, SelectSingleNode returns null, the loop throws and the method returns
                // 1, skipping the sections after it.
                foreach(XmlNode childNode in xDoc.DocumentElement.SelectSingleNode("HPBC").ChildNodes)
                {
                    string strName = childNode.InnerText;

                    string strValueToDelete = startMenuFolder + strName + ".lnk";
                    if (File.Exists(strValueToDelete))
                    {
                        File.Delete(strValueToDelete);
                    }
                }
                foreach (XmlNode childNode in xDoc.DocumentElement.SelectSingleNode("HPHC").ChildNodes)
                {
                    string strName = childNode.InnerText;

                    string strValueToDelete = startMenuFolder + strName + ".lnk";
                    if (File.Exists(strValueToDelete))
                    {
                        File.Delete(strValueToDelete);
                    }
                }
                foreach (XmlNode childNode in xDoc.DocumentElement.SelectSingleNode("HPSI").ChildNodes)
                {
                    string strName = childNode.InnerText;

                    string strValueToDelete = startMenuFolder + strName + ".lnk";
                    if (File.Exists(strValueToDelete))
                    {
                        File.Delete(strValueToDelete);
                    }
                }
                foreach (XmlNode childNode in xDoc.DocumentElement.SelectSingleNode("HPHNC").ChildNodes)
                {
                    string strName = childNode.InnerText;

                    string strValueToDelete = startMenuFolder + strName + ".lnk";
                    if (File.Exists(strValueToDelete))
                    {
                        File.Delete(strValueToDelete);
                    }
                }
                return 0;
            }
            catch
            {
                return 1;
            }
        }

        /// <summary>
        /// Reads the all-users Programs folder from the Shell Folders key. Any failure returns an
        /// empty string instead of throwing.
        /// </summary>
        private static string getStartUpPath()
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders");
                Object startUpRegPath = rKey.GetValue("Common Programs");
                rKey.Close();
                return (string)startUpRegPath;
            }
            catch
            {
                return "";
            }

        }

        internal static void deleteRunKeys()
        {
            try
            {
                // The key opened is Run, not RunOnce. On 32-bit
                // Windows the Wow6432Node key is missing, so the second OpenSubKey returns null
                // and the catch ends the method quietly.
                RegistryKey runKey = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\Run", true);
                if (runKey.GetValue("IXVEVO Health Check Scheduler", null) != null)
                    runKey.DeleteValue("IXVEVO Health Check Scheduler");
                runKey.Close();

                RegistryKey wowRunKey = Registry.LocalMachine.OpenSubKey(@"Software\Wow6432Node\Microsoft\Windows\CurrentVersion\Run", true);
                if (wowRunKey.GetValue("IXVEVO Health Check Scheduler", null) != null)
                    wowRunKey.DeleteValue("IXVEVO Health Check Scheduler");
                wowRunKey.Close();
            }
            catch { }
        }
    }
}
