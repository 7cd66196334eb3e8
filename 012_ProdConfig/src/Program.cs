/*
 * Reads system identifiers from WMI and writes product and targeting values into the registry
 * under the machine's support key. Main takes the first 11 characters of the system family and
 * keeps characters 9 and 10 as the product line in a static field. It then calls
 * ApplyRegistryChanges, which depends on that field already being set. ApplyRegistryChanges sets
 * SysID and ProductID on the support key, empties the Targeting subkey, and refills it from SKU
 * entries in an XML resource embedded in a signature-checked assembly. The WMI, file and ini
 * helpers catch their own errors and return an empty, null or default value, while any other error
 * ends ApplyRegistryChanges with false.
 */
using System;
using System.Windows.Forms;
using System.Management;
using System.IO;
using System.Xml;
using Microsoft.Win32;
using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.Common.Security;
using System.Reflection;


namespace ProdConfig
{
    static class Program
    {
        /// <summary>
        /// Inserted between "Software\\" and the vendor key in every registry path below. For
        /// example, a PROCESSOR_ARCHITECTURE of "AMD64" yields "Wow6432Node\\", and "x86" yields an
        /// empty string.
        /// </summary>
        private static string str64RegPath = Environment.ExpandEnvironmentVariables("%PROCESSOR_ARCHITECTURE%").Contains("64")? "Wow6432Node\\":"";

        /// <summary>
        /// Set once by Main and only used there to derive productLine. It can be null if WMI
        /// returns a null SystemFamily.
        /// </summary>
        private static string psgProductFamily;
        /// <summary>
        /// Two-character product line read by ApplyRegistryChanges. It must be assigned before that
        /// method runs, because it is otherwise null and never matches "6J".
        /// </summary>
        private static string productLine;
        [STAThread]
        static void Main()
        {           
            psgProductFamily = GetProductLineFirst11FromWMI();
            // Characters at index 9 and 10. For example, the default "103C_5335KV" gives "KV". A
            // null or shorter value gives "", which matches no product line branch. The bool
            // result of the next call is ignored.
            productLine = (psgProductFamily != null && psgProductFamily.Length >= 11) ? psgProductFamily.Substring(9,2) : "";
            ApplyRegistryChanges();
        }
        public static bool ApplyRegistryChanges()
        {
            try
            {
                // The same support key is opened here for writing and created if it is absent.
                string str64RegPathLocalMachine = "Software\\" + str64RegPath + "MellaDor\\HPActiveSupport";
                RegistryKey keyPKLocalMachineSFX = Registry.LocalMachine.OpenSubKey(str64RegPathLocalMachine, true);
                if (keyPKLocalMachineSFX == null)
                {
                    keyPKLocalMachineSFX = Registry.LocalMachine.CreateSubKey(str64RegPathLocalMachine);
                }

                // For product line "6J" only, SysID is preset, so the generic fill further down
                // will not overwrite it. On the touch branch ProductID is also preset, which keeps
                // the WMI product number out of that value.
                if (productLine == "6J")
                {
                    if (keyPKLocalMachineSFX != null)
                    {
                        keyPKLocalMachineSFX.SetValue("SysID", "Pavilion");

                        if (IsTouchSmart())
                        {
                            keyPKLocalMachineSFX.SetValue("ProductID", "TS");
                        }
                        else
                        {
                            // An undefined PCBRAND stays as the literal "%PCBRAND%" after
                            // expansion, so the comparison is false and SysID keeps its earlier
                            // value.
                            if (Environment.ExpandEnvironmentVariables("%PCBRAND%").ToLower() == "presario")
                            {
                                keyPKLocalMachineSFX.SetValue("SysID", "Presario");
                            }
                        }
                    }
                }

                RegistryKey reg = Registry.LocalMachine.OpenSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Targeting", true);
                if (reg == null)
                {
                    reg = Registry.LocalMachine.CreateSubKey("Software\\" + str64RegPath + "MellaDor\\HPActiveSupport\\GARRIRA\\Targeting");
                }
                // Every existing value under Targeting is removed, so only entries matched in this
                // run remain. A failure part way through is swallowed and leaves the remaining
                // values in place.
                try
                {
                    string[] valueNames = reg.GetValueNames();
                    foreach (string valueName in valueNames)
                    {
                        reg.DeleteValue(valueName);
                    }
                }
                catch { }

                try
                {
                    // Only a version string starting with "6.2" writes "8". For example,
                    // 6.2.9200.0 gives "8", and any other version gives "7".
                    reg.SetValue(@"Windows", (Environment.OSVersion.Version.ToString().StartsWith("6.2") ? "8" : "7"));
                }catch{}

                // Both identifiers come from WMI and are "" on failure. An empty value disables
                // the matching SKU branch in the loop below.
                string productNumber = GetProductNumber();
                string sysID = GetSysID();

                // Runs for every product line, not just "6J".
                if ((string)keyPKLocalMachineSFX.GetValue("ProductID", "") == "")
                {
                    keyPKLocalMachineSFX.SetValue("ProductID", productNumber);
                }

                if ((string)keyPKLocalMachineSFX.GetValue("SysID", "") == "")
                {
                    keyPKLocalMachineSFX.SetValue("SysID", sysID);
                }

                // A null document, meaning a missing file, a failed check or a bad resource, skips
                // targeting, so Targeting ends up holding only the Windows value.
                XmlDocument xmlDoc = LoadSKUXml();
                if (xmlDoc != null)
                {
                    foreach (XmlNode node in xmlDoc.DocumentElement.SelectNodes("SKUS/SKU"))
                    {
                        // Each SKU node must contain KeyName, KeyValue and IdType. If any is
                        // absent, SelectSingleNode returns null and the resulting exception ends
                        // the method with false.
                        String keyName = node.SelectSingleNode("KeyName").InnerText;
                        String keyValue = node.SelectSingleNode("KeyValue").InnerText;
                        String idType = node.SelectSingleNode("IdType").InnerText;

                        // IdType chooses which local identifier is compared: the system SKU or the
                        // baseboard product. The SysID written to the registry above is not used
                        // here. Any other IdType is ignored. A later SKU with the same KeyName
                        // overwrites an earlier one.
                        switch (idType)
                        {
                            case "ProductID":

                                if (productNumber != "")
                                {
                                    if (HasId(node, productNumber))
                                    {
                                        reg.SetValue(keyName, keyValue);
                                    }
                                }

                                break;

                            case "SysID":

                                if (sysID != "")
                                {
                                    if (HasId(node, sysID))
                                    {
                                        reg.SetValue(keyName, keyValue);
                                    }
                                }
                                
                                break;
                        }
                    }
                }
            }
            catch (System.Exception e)
            {
                // Any uncaught error stops all remaining writes. Values written before the error
                // stay in the registry.
                return false;
            }
            return true;
        }

        /// <summary>
        /// Checks whether the SKU node holds an Id element with the given value.
        /// </summary>
        private static bool HasId(XmlNode node, string id)
        {
            // The comparison is ordinal and case-sensitive against every Id child. A node with no
            // Id elements never matches.
            foreach (XmlNode idNode in node.SelectNodes("Id"))
            {
                if (idNode.InnerText == id)
                {
                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Gets the Product Number for a computer. Called by ApplyRegistryChanges
        /// </summary>
        private static string GetProductNumber()
        {
            try
            {
                // Only the first returned instance is used. A missing or null SystemSKU throws
                // inside the try and yields "".
                ManagementObjectSearcher mgmtSearcher = new ManagementObjectSearcher("root\\wmi", "Select * from MS_SystemInformation");
                foreach (ManagementObject temp in mgmtSearcher.Get())
                {
                    return temp["SystemSKU"].ToString();
                }
            }
            catch { }
            return "";
        }

        private static string GetSysID()
        {
            try
            {
                // Reads the baseboard product from the first Win32_BaseBoard instance, falling
                // back to "" the same way GetProductNumber does.
                ManagementObjectSearcher mgmtSearcher = new ManagementObjectSearcher("root\\cimv2", "Select * from Win32_BaseBoard");                
                foreach (ManagementObject temp in mgmtSearcher.Get())
                {
                    return temp["Product"].ToString();
                }
            }
            catch { }
            return "";
        }

        private static XmlDocument LoadSKUXml()
        {
            try
            {
                XmlDocument doc = new XmlDocument();
                // With no resolver, external entities and DTDs referenced by the XML are not
                // fetched.
                doc.XmlResolver = null;
                String mainAppPath = IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath;               
                String path = mainAppPath + @"\Resources\GARRIRA_SKU.dll";
                bool Successful=false;

                if (File.Exists(path))
                {
                    // The assembly is loaded only after the signature check passes, and the XML is
                    // read from its embedded resource.
                    if (Validation.VerifyHPSignature(path) == true)
                    {
                        Assembly assembly = Assembly.LoadFile(Path.GetFullPath(path));

                         if (assembly != null)
                         {
                                // If the named resource is absent, GetManifestResourceStream
                                // returns null. The StreamReader constructor then throws, and the
                                // catch returns null.
                                using (Stream stream = assembly.GetManifestResourceStream("GARRIRA_SKU.GARRIRA_SKU.xml"))
                                using (StreamReader reader = new StreamReader(stream))
                                {
                                    doc.LoadXml(reader.ReadToEnd());
                                    reader.Close();
                                    stream.Close();
                                    Successful=true;
                                }
                                                            
                        }
                    }
                }

                // The flag turns every path that did not load the resource into a null result.
                if (!Successful)
                    doc = null;

                return doc;
            }
            catch { }

            return null;
        }

        private static string GetProductLineFirst11FromWMI()
        {
            string queryStr = "Select SystemFamily from MS_SystemInformation";
            ManagementObjectSearcher mgmtSearcher = new ManagementObjectSearcher("root\\wmi", queryStr);

            // Default returned when the query throws. If the query returns no rows, the default is
            // still truncated and uppercased below.
            string retVal = "103C_5335KV";
            try
            {
                foreach (ManagementObject temp in mgmtSearcher.Get())
                {
                    // A null SystemFamily makes the Length check throw. The catch then returns
                    // null, which Main handles.
                    retVal = (string)temp["SystemFamily"];
                    break;
                }
                if (retVal.Length > 11)
                    retVal = retVal.Substring(0, 11);
                return retVal.ToUpper();
            }
            catch
            {
            }
            finally
            {
                mgmtSearcher.Dispose();
            }
            return retVal;      //on get an error return default 103C_5335KV
           
        }

        /// <summary>
        /// **Check via the environment or the default user's Product Init if this is a TouchSmart or Crossfire**
        /// </summary>
        private static bool IsTouchSmart()
        {
            // An unset PLT.TOU expands to its literal name, so only an explicit "1" returns true
            // here.
            if (Environment.ExpandEnvironmentVariables("%PLT.TOU%") == "1") return true; //if global variable is 1 return true

            return getPCSUBBRANDForCPC().ToLower() == "crossfire"; //only return true if this is crossfire
        }

        /// <summary>
        /// ** gets PCSUBBRAND from the default user's product init file, used for TS detection **
        /// </summary>
        private static string getPCSUBBRANDForCPC()
        {
            string subBrand = "";

            try
            {
                // Reads from the .DEFAULT user hive, not the current user. A missing key returns
                // "".
                RegistryKey rs_key = Registry.Users.OpenSubKey(@".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\IXVEVO\HPQware", false);
                if (rs_key == null) //if we didn't find the key (for our user)
                {
                    return subBrand; //leave this as an empty string.
                }
                // RStonePost holds the ini file path. A missing value gives "", which getINIValue
                // treats as a file that does not exist.
                string userProductIni = Convert.ToString(rs_key.GetValue("RStonePost", "")); //get path from reg
                subBrand = getINIValue(userProductIni, "PCSUBBRAND="); //grab value of PCSUBBRAND, used for determining TS

            }
            catch (Exception ex)
            {

            }

            return subBrand;
        }

        /// <summary>
        /// * ** gets the value of the given search string from given ini file **
        /// </summary>
        private static string getINIValue(string RSFile, string searchStr)
        {
            string iniValue = "";

            try
            {

                if (File.Exists(RSFile)) //get rstone.ini file
                {
                    StreamReader sr; //set up to read in the ini file
                    sr = new StreamReader(RSFile); //read in the ini file
                    string rsData;
                    rsData = sr.ReadToEnd();
                    sr.Close();

                    //now start looking for values in the RStone.ini file
                    
                    string lowerRS = rsData.ToLower(); //put RS file in lower case letters
                    // The search ignores case by finding the key in a lowercased copy, then
                    // cutting the value from the original text at the same index.
                    int sLoc = lowerRS.IndexOf(searchStr.ToLower()); //get index of our search string
                    if (sLoc >= 0)//if we found it in the file
                    {
                        int cRet = rsData.IndexOf("\r", sLoc); //get location of next carraige return
                        if (cRet > 0) //found the carriage return
                        {
                            // For example, with "PCSUBBRAND=abc\r\n" and a key length of 11, sLoc
                            // is 0 and cRet is 14, so Substring(11, 3) gives "abc". A value with
                            // no following "\r", such as one on the last line, stays "".
                            iniValue = rsData.Substring(sLoc + searchStr.Length, cRet - sLoc - searchStr.Length); //get just the value we're after...
                        }


                    }
                }
            }
            catch (Exception ex)
            {

            }
            return iniValue;
        }
    }
}
