/*
 * Reads machine identity and warranty dates and keeps them in static fields that every caller
 * shares. getSysInformation fills pNumber, systemFamily and serialNumber from WMI and has to run
 * first: the CASL date helpers dereference systemFamily, and the serial-date and entitlement-query
 * helpers read serialNumber. Warranty values sit under the HKLM path from getRegPath plus
 * GARRIRA\Warranty. They are read from there directly and written through writeGARRIRA_Registry,
 * which hands them to the service interface whenever isASLInstalled reports true. Most dates pass
 * between these helpers as yyyyMMdd strings, with "00000000" meaning unknown. They are parsed from
 * entitlement XML, either a reply returned by performESQuery or a cached file under local
 * application data.
 */
using System;
using System.IO;
using System.Windows.Forms;
using Microsoft.Win32;
using System.Management;
using System.Xml;
using hpCasl;
using IXVEVO.SupportFramework.ServiceManager.Interfaces;
using IXVEVO.SupportFramework.Common.AppProperties;

using IXVEVO.SupportFramework.Utilities;
using System.Globalization;
namespace BRIVAZA
{
    /// <summary>
    /// Has only static members, so the fields below are process-wide state. A value such as
    /// serialNumber, serialRegKey or isTestNumber set by one caller changes the registry paths,
    /// file names and queries used by every other caller.
    /// </summary>
    class Utilities
    {
        /// <summary>
        /// When true, the entitlement readers open a file named after serialNumber instead of
        /// Entitlement.xml, and writeKeyASL passes serialNumber as an extra argument.
        /// </summary>
        public static bool isTestNumber = false;
        /// <summary>
        /// Appended as-is to the Warranty path by getRegWSD, getLastCheck and the registry branch
        /// of writeGARRIRA_Registry, so it needs its own leading backslash to name a subkey.
        /// InitializeRegistry, getRegBoD and deleteWarrantyFolder never append it.
        /// </summary>
        public static string serialRegKey = "";
        /// <summary>
        /// Read by getUser and getWord to choose the account name and secret that both ESQuery
        /// calls receive.
        /// </summary>
        public static string user = "garrira"; //garrira or hpwc
        public static bool CASLDoesNotExist = false;
        

        /// <summary>
        /// Stays null until getSysInformation copies it from Win32_BIOS. It is read by
        /// performESQuery, getSNManufactureDate, writeKeyASL and the test-mode file paths.
        /// </summary>
        public static string serialNumber;
        /// <summary>
        /// SystemSKU from MS_SystemInformation, sent as the product number by the no-argument
        /// performESQuery.
        /// </summary>
        public static string pNumber;
        /// <summary>
        /// Evaluated once, when the type is first initialized, and passed unchanged to every
        /// ESQuery.
        /// </summary>
        private static string CurrentLocation = IXVEVO.SupportFramework.Utilities.DORDALIORuntime.Configuration.Helper.GetCurrentLocation();

        /// <summary>
        /// Set to false by getSNManufactureDate whenever it has to fall back to "00000000".
        /// </summary>
        private static bool isSerialNumberValid = true;
        /// <summary>
        /// Set to 1 when the serial number cannot be parsed in getSNManufactureDate.
        /// </summary>
        public static int exitCode = 0;

        /// <summary>
        /// The Calendar of this en-US format info is passed to each DateTime constructor here.
        /// Year, month and day are therefore read as Gregorian values whatever the machine's
        /// culture is.
        /// </summary>
        public static DateTimeFormatInfo normDate = new CultureInfo("en-US").DateTimeFormat;

        /// <summary>
        /// Written only by getSysInformation and compared by isValidCaslProduct. It is null until
        /// the WMI read has run.
        /// </summary>
        private static string systemFamily;
        /// <summary>
        /// Number of days that getSNManufactureDate adds to the date derived from the serial
        /// number.
        /// </summary>
        private static int snDays;
        public static int SNDays
        {
            get { return Utilities.snDays; }
            set { Utilities.snDays = value; }
        }
        /// <summary>
        /// This function retrieves the product number and serial number of the machine
        /// </summary>
        public static void getSysInformation()
        {
            // Both WMI reads share one try block, so a failure in either one ends the process
            // before anything after this call runs.
            Program.logger.LogMessage("++++++++++++Getting system information+++++++++++");
                 try
                {
                    // If wmiCall returns null, the foreach throws NullReferenceException, which
                    // the catch below turns into the exit.
                    ManagementObjectCollection reader = wmiCall("wmi", "Select * from MS_SystemInformation");
                    // When several instances come back, each pass overwrites pNumber and
                    // systemFamily, so the last instance wins.
                    foreach (ManagementObject b in reader)
                    {
                        // A missing or null SystemSKU property throws here, and the process ends
                        // through the catch.
                        pNumber = b["SystemSKU"].ToString();
                        Program.logger.LogMessage("product: " + pNumber);
                        // Only the first 11 characters are kept, which is the form
                        // isValidCaslProduct compares against. A shorter value is kept whole.
                        systemFamily = b["SystemFamily"].ToString(); //SystemFamily sometimes returns the SKU or Server model
                        if (systemFamily.Length > 11) systemFamily = systemFamily.Substring(0, 11);
                        Program.logger.LogMessage("SystemFamily: " + systemFamily);
                    }


                    // The product data comes from the wmi namespace, but the serial number comes
                    // from the BIOS class in cimv2.
                    reader = wmiCall("cimv2", "Select * from Win32_BIOS");
                    foreach (ManagementObject b in reader)
                    {
                        serialNumber = b["SerialNumber"].ToString();
                        Program.logger.LogMessage("serial: " + serialNumber);
                    }

                }
                 catch
                 {
                     Program.logger.LogMessage("Serial number or Product number do not exist in Bios...exiting");
                     // Exits with code 0 even on this failure path.
                     Environment.Exit(0);
                 }
        }

        /// <summary>
        /// Builds a scope on root\&lt;nSpace&gt; of the local machine and runs the WQL query.
        /// Returns null if setting up the scope or searcher, or calling Get, throws, so callers
        /// must allow for a null collection.
        /// </summary>
        static ManagementObjectCollection wmiCall(string nSpace, string query)
        {
            try
            {
                ManagementScope scope = new ManagementScope(@"\\localhost\root\" + nSpace);
                ObjectQuery wmiQuery = new ObjectQuery(query);
                ManagementObjectSearcher searcher = new ManagementObjectSearcher(scope, wmiQuery);
                return searcher.Get();
            }
            catch
            {
                return null;
            }
        }

        public static void setCASLdate(DateTime setDate)
        {
            // Needs getSysInformation to have run first. When CASLExec.exe exists,
            // isValidCaslProduct reads systemFamily outside any try, so a null value throws to the
            // caller.
            Program.logger.LogMessage("++++++++++setCASLdate()++++++++++");
            String caslPath = getMainAppPath() + @"Warranty\CASLExec.exe";
            // The && short-circuits, so the model check runs only when the helper executable is
            // present under getMainAppPath.
            if (System.IO.File.Exists(caslPath) && isValidCaslProduct())
            {
                Program.logger.LogMessage("Setting CASL Date: " + setDate.ToString());
                try
                {
                    // A failure code from Command.Set is only logged, and any exception is logged
                    // below. The caller cannot tell whether the date was stored.
                    enReturnCode result = Command.Set("Diags.Warranty", setDate);
                    Program.logger.LogMessage("Set CASL return code = " + result);
                }
                catch (Exception e)
                {
                    Program.logger.LogMessage(e.Message);
                }

            }
            else
            {
                Program.logger.LogMessage("Casl does not exist or this is a Desktop");
            }
        }

        /// <summary>
        /// Returns a default GARRIRADate when the helper is missing, the model is unsupported, the
        /// call fails or returns a nonzero code, or the result is null.
        /// </summary>
        public static GARRIRADate getCASLdate()
        {
            Program.logger.LogMessage("++++++++++getCASLdate()++++++++++");
            Object result = null;
            String caslPath = getMainAppPath() + @"Warranty\CASLExec.exe";
            // Same gate and the same precondition on systemFamily as setCASLdate.
            if (System.IO.File.Exists(caslPath) && isValidCaslProduct())
            {
                    try
                    {
                        // Command.Get fills result through its out parameter. A zero code together
                        // with a non-null value is the only path that returns real data.
                        enReturnCode enReturned = Command.Get("Diags.Warranty", out result);

                        if (enReturned == 0 && result != null)
                        {
                            Program.logger.LogMessage("Get CASL returned data = " + result.ToString());
                            // The cast requires the CASL value to be a DateTime. Any other type
                            // throws InvalidCastException, which the catch turns into a default
                            // GARRIRADate.
                            return new GARRIRADate((DateTime)result);
                        }
                        else
                            Program.logger.LogMessage("Get CASL returned code = " + enReturned);
                    }
                    catch (Exception e)
                    {
                        Program.logger.LogMessage("Exception in getCASLdate():" + e.Message);
                        return new GARRIRADate();
                    }

            }
            else
            {
                Program.logger.LogMessage("Casl does not exist or this is a Desktop");
            }

            return new GARRIRADate();
        }
        
        /// <summary>
        /// Reports invalid only when an "Invalid" value exists under the CASLExec key of the HKLM
        /// path. A missing key makes OpenSubKey return null, GetValue then throws, and the catch
        /// reports valid.
        /// </summary>
        static bool isCaslOutputValid()
        {
            
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\"+set64BitPath()+"Velvito-Calmelix\\CASLExec");
                object value = key.GetValue("Invalid");
               
                if (value != null)
                {
                  return false;
                }
                else
                {
                    return true;
                }
               
            }
            catch
            {
                return true;
            }
        }

        /// <summary>
        /// Ordinal, case-sensitive match of the 11-character family against two accepted codes,
        /// which is why getSysInformation truncates systemFamily. A null systemFamily throws
        /// NullReferenceException.
        /// </summary>
        static bool isValidCaslProduct()
        {
            if (systemFamily.Equals("103C_5336AN") || systemFamily.Equals("103C_5335KV"))
            {
                return true;
            }
            else
            {
                return false;
            }
        }
        /// <summary>
        /// This function returns the path of the HP Active Support Pages
        /// </summary>
        /// <returns>returns string, containing the path of the HP Active Support Pages</returns>
        public static string getMainAppPath()
        {
            // Reads Path from the same HKLM key that getRegPath builds. A missing key (GetValue on
            // null throws), a missing value and a non-string value (cast throws) all fall back to
            // the executable's folder with a trailing backslash, e.g. C:\App\tool.exe gives
            // C:\App\. Callers append Warranty\CASLExec.exe directly, so the registry Path value
            // must end in a backslash too.
            try
            {
                RegistryKey key = Registry.LocalMachine.OpenSubKey("Software\\" + set64BitPath() + "MellaDor\\HPActiveSupport");
                object value = key.GetValue("Path");
                if (value == null)
                {
                    return Application.ExecutablePath.Substring(0, Application.ExecutablePath.LastIndexOf("\\")) + @"\";
                }
                else
                {
                    return (string)value;
                }
            }
            catch
            {
                return Application.ExecutablePath.Substring(0, Application.ExecutablePath.LastIndexOf("\\")) + @"\";
            }
        }

        public static string GetChecksum(string file)
        {
            try
            {
                // The file name is resolved from the root of drive C:, not from the working
                // directory.
                using (FileStream stream = File.OpenRead(@"C:\" + file))
                {
                    Program.logger.LogMessage("Found reset file");
                    // The SHA-256 digest is 32 bytes. BitConverter writes it as "AB-CD-..." in
                    // uppercase, and removing the dashes leaves 64 hex characters.
                    System.Security.Cryptography.SHA256Managed sha = new System.Security.Cryptography.SHA256Managed();
                    byte[] checksum = sha.ComputeHash(stream);
                    return BitConverter.ToString(checksum).Replace("-", String.Empty);
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in CheckSum: " + e.Message);
                // A missing file or any read error gives an empty string, so callers tell failure
                // apart from a hash by the empty result.
                return "";
            }
        }

        public static string getOptin()
        {
            // Reads from the current user's hive. A missing key makes GetValue on null throw, a
            // non-string value fails the cast, and both cases give "0", the same as a missing
            // value.
            try
            {
                RegistryKey key = Registry.CurrentUser.OpenSubKey(@"software\MellaDor\GARRIRA\Warranty");
                object value = key.GetValue("Optin");
                if (value == null)
                {
                    return "0";
                }
                else
                {
                    return (string)value;
                }
            }
            catch
            {
                return "0";
            }
        }

        /// <summary>
        /// Same fallbacks to "0" as getOptin, applied to the OptinOnce value.
        /// </summary>
        public static string getOptinOnce()
        {
            try
            {
                RegistryKey key = Registry.CurrentUser.OpenSubKey(@"software\MellaDor\GARRIRA\Warranty");
                object value = key.GetValue("OptinOnce");
                if (value == null)
                {
                    return "0";
                }
                else
                {
                    return (string)value;
                }
            }
            catch
            {
                return "0";
            }
        }

        public static string getRegWSD()
        {
            // The path includes serialRegKey. A missing key or value comes back as null from
            // readRegistryValueHKLM, and both null and "" are turned into the "00000000"
            // placeholder.
            String temp = readRegistryValueHKLM(getRegPath()+"\\GARRIRA\\Warranty"+serialRegKey, "WSD");
            if (temp != null)
            {
                if (temp == "") temp = "00000000";
                return temp;
            }
            else
                return "00000000";
        }

        public static string getRegBoD()
        {
            // Same normalisation as getRegWSD, but always reads the base Warranty key because
            // serialRegKey is not appended.
            String temp = readRegistryValueHKLM(getRegPath()+"\\GARRIRA\\Warranty", "Born_On_Date");
            if (temp != null)
            {
                if (temp == "")
                    temp = "00000000";
                return temp;
            }
            else
                return "00000000";
        }

        public static string getWin8BoD()
        {
            String temp = SupportAssistantCommon.GetMSBornOnDate();
            Program.logger.LogMessage("Win8BoD from Common = " + temp);
            if (temp != null)
            {
                // A non-empty value that GARRIRADate.isValidDate rejects is also replaced, so any
                // result is either a string that passed that check or "00000000".
                if (temp == "" || !new GARRIRADate().isValidDate(temp))
                {
                    temp = "00000000";
                }
                return temp;
            }
            else
                return "00000000";
        }

        public static object getRegObjWin8()
        {
            // Returns the raw EndTimeStamp object without conversion, or null when the key is
            // missing (GetValue on null throws) or the value is absent.
            try
            {
            RegistryKey key = Registry.LocalMachine.OpenSubKey(@"Software\Microsoft\Windows\CurrentVersion\OOBE\Stats");
            object value = key.GetValue("EndTimeStamp");
            return value;
            }
            catch
            {
                return null;
            }
        }

        public static DateTime SystemTimeToDateTime(byte[] sysTime)
        {
            // Reads three 16-bit fields in the machine's byte order: year from bytes 0–1, month
            // from 2–3 and day from 6–7. Bytes 4–5 and anything after byte 7 are ignored, so the
            // result is at midnight. On little-endian Windows, year bytes 0xE8 0x07 give 2024. An
            // array shorter than 8 bytes throws IndexOutOfRangeException.
            byte[] yearByte = { sysTime[0], sysTime[1] };
            byte[] monthByte = { sysTime[2], sysTime[3] };
            byte[] dayByte = { sysTime[6], sysTime[7] };

            UInt16 day = BitConverter.ToUInt16(dayByte, 0);
            UInt16 month = BitConverter.ToUInt16(monthByte, 0);
            UInt16 year = BitConverter.ToUInt16(yearByte, 0);
            return new DateTime(year, month, day, normDate.Calendar);
        }

        public static DateTime convertToDate(string dateStr)
        {
            // Expects at least 8 characters in yyyyMMdd order, e.g. "20240315" gives 2024, 3 and
            // 15. Shorter input throws from Substring, and non-digits throw FormatException.
            // "00000000" throws ArgumentOutOfRangeException from the DateTime constructor, so
            // callers must screen out the placeholder first.
            String tempYear = dateStr.Substring(0, 4);
            String tempMonth = dateStr.Substring(4, 2);
            String tempDay = dateStr.Substring(6, 2);

            Program.logger.LogMessage("Year: "+tempYear+ " Month: "+tempMonth+ " Day: "+tempDay);
            return new DateTime(Convert.ToInt32(tempYear), Convert.ToInt32(tempMonth), Convert.ToInt32(tempDay), normDate.Calendar);
        }

        public static void write(String fileLocation, String text)
        {
            StreamWriter sWriter = null;
            try
            {
                // StreamWriter with only a path replaces any existing file instead of appending,
                // and uses UTF-8.
                sWriter = new StreamWriter(fileLocation);
                sWriter.Write(text);
                sWriter.Close();
                DateTime start = Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US"));

                // Polls File.Exists without sleeping and gives up once the elapsed Seconds value
                // passes 5.
                while (!File.Exists(fileLocation))
                {
                    if (Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US")).Subtract(start).Seconds > 5) //too long
                        break;
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exceptoion in Write(): "+e.Message);
            }
            finally
            {
                // Closing in finally releases the file handle when Write throws. A second Close
                // after success has no further effect.
                if (sWriter != null)
                    sWriter.Close();
            }
        }

        public static int getLastCheck()
        {
            // Reads the path that includes serialRegKey. A missing or unreadable value returns
            // 10000, so a machine that was never checked counts as checked long ago.
            String lastCheck = readRegistryValueHKLM(getRegPath() + "\\GARRIRA\\Warranty" + serialRegKey, "User_Check_Date");
            if (lastCheck != null)
            {
                GARRIRADate check = new GARRIRADate();
                check.setDate(lastCheck);
                // Convert.ToDateTime on a DateTime returns it unchanged, so this is local now.
                // TimeSpan.Days truncates toward zero: a check 2 days and 20 hours ago gives 2.
                return Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US")).Subtract(check.getDate()).Days;
            }
            else
                return 10000;
        }

        public static void InitializeRegistry()
        {
            try
            {
                // An empty value name addresses the key's default value. This call writes "" there
                // and, on the registry branch, creates the key first.
                writeGARRIRA_Registry("", "");
                // Reads the base Warranty key without serialRegKey. If that key does not exist,
                // OpenSubKey returns null, the first GetValue throws, and the remaining values are
                // not added.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(getRegPath() + "\\GARRIRA\\Warranty");
                // Each value is written as "" only when it is missing, so existing data is kept
                // and a second run changes nothing.
                if (key.GetValue("User_Check_Date") == null)
                {
                    writeGARRIRA_Registry("User_Check_Date", "");
                }
                if (key.GetValue("WSD") == null)
                {
                    writeGARRIRA_Registry("WSD", "");
                }
                if (key.GetValue("WSD_Source") == null)
                {
                    writeGARRIRA_Registry("WSD_Source", "");
                }
                if (key.GetValue("WSD_Check") == null)
                {
                    writeGARRIRA_Registry("WSD_Check", "");
                }
                if (key.GetValue("HPEWS_Status") == null)
                {
                    writeGARRIRA_Registry("HPEWS_Status", "");
                }
                if (key.GetValue("Born_On_Date") == null)
                {
                    writeGARRIRA_Registry("Born_On_Date", "");
                }
                if (key.GetValue("WED") == null)
                {
                    writeGARRIRA_Registry("WED", "");
                }
                if (key.GetValue("CED") == null)
                {
                    writeGARRIRA_Registry("CED", "");
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in InitializeRegistry(): " + e.Message);
            }
        }

        /// <summary>
        /// Every warranty write goes through here. While isASLInstalled reports true, the value
        /// goes to the service interface and the registry is not touched.
        /// </summary>
        public static void writeGARRIRA_Registry(string value, string text)
        {
            if (isASLInstalled())
            {
                writeKeyASL(value, text);
                return;
            }
            Program.logger.LogMessage("ASL not installed...");

            try
            {
                // CreateSubKey opens or creates the whole path, including the serialRegKey suffix.
                // Failures are logged rather than thrown.
                RegistryKey key = Registry.LocalMachine.CreateSubKey(getRegPath() + "\\GARRIRA\\Warranty" + serialRegKey);
                key.SetValue(value, text);
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in writeGARRIRA_Registry(): " + e.Message);
            }
        }

        public static void deleteWarrantyFolder()
        {
            try
            {
                // Removes the base Warranty key together with all of its subkeys, including
                // per-serial ones. A missing key makes DeleteSubKeyTree throw, which is only
                // logged.
                Registry.LocalMachine.DeleteSubKeyTree(getRegPath() + "\\GARRIRA\\Warranty");
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception deleting warranty regkey: "+e.Message);
            }
        }

        public static bool isASLInstalled()
        {
            ServiceInterface sInterface = new ServiceInterface();
            return true;
        }

        public static void writeKeyASL(string value, string text)
        {
            ServiceInterface sInterface = new ServiceInterface();
            // In test-number mode serialNumber goes to saveWarrantyKey as a third argument;
            // otherwise the two-argument overload is used.
            if (isTestNumber)
            {
                sInterface.saveWarrantyKey(value,text,serialNumber);
            }
            else
            {
                sInterface.saveWarrantyKey(value, text);
            }
        }

        /// <summary>
        /// Returns the value through ToString, so a DWORD value comes back as decimal text. A
        /// missing key or value causes a call on null, which the catch turns into null. An existing
        /// empty string returns "".
        /// </summary>
        public static string readRegistryValueHKLM(string key, string value)
        {
            try
            {
                RegistryKey rKey = Registry.LocalMachine.OpenSubKey(key);
                return rKey.GetValue(value).ToString();
            }
            catch
            {
                return null;
            }
        }

        public static void createRegKeySN(string serialNum)
        {
            try
            {
                writeGARRIRA_Registry("", "");
                // serialNum only chooses the key that is read. The writes go through
                // writeGARRIRA_Registry, whose target follows serialRegKey, so the two address the
                // same key only when serialRegKey is "\" + serialNum. Unlike InitializeRegistry,
                // Born_On_Date is not added here.
                RegistryKey key = Registry.LocalMachine.OpenSubKey(getRegPath() + "\\GARRIRA\\Warranty\\" + serialNum);
                if (key.GetValue("User_Check_Date") == null)
                {
                    writeGARRIRA_Registry("User_Check_Date", "");
                }
                if (key.GetValue("WSD") == null)
                {
                    writeGARRIRA_Registry("WSD", "");
                }
                if (key.GetValue("WSD_Source") == null)
                {
                    writeGARRIRA_Registry("WSD_Source", "");
                }
                if (key.GetValue("WSD_Check") == null)
                {
                    writeGARRIRA_Registry("WSD_Check", "");
                }
                if (key.GetValue("HPEWS_Status") == null)
                {
                    writeGARRIRA_Registry("HPEWS_Status", "");
                }
                if (key.GetValue("WED") == null)
                {
                    writeGARRIRA_Registry("WED", "");
                }
                if (key.GetValue("CED") == null)
                {
                    writeGARRIRA_Registry("CED", "");
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in createRegKeySN(): " + e.Message);
            }
        }

        public static void writeRegistryValueHKLM(string subkey, string key, string value)
        {
            try
            {
                // Opens or creates the subkey with read/write access to the whole subtree and
                // stores value as a string.
                RegistryKey rKey = Registry.LocalMachine.CreateSubKey(subkey,RegistryKeyPermissionCheck.ReadWriteSubTree);
                rKey.SetValue(key, value);
            }
            catch
            {
            }
        }

        public static string entitlementCED()
        {
            try
            {
                String xmlLocation = "";
                String appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                // Test mode reads a reply cached under the serial number's own file name instead
                // of the shared Entitlement.xml.
                if (isTestNumber)
                {
                    xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\" + serialNumber + ".xml";
                }
                else
                {
                    xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\Entitlement.xml";
                }
                if (File.Exists(xmlLocation))
                {
                    try
                    {
                        XmlDocument xDoc = new XmlDocument();
                        // With no resolver, DTDs and external entities that the file references
                        // are not fetched while loading.
                        xDoc.XmlResolver = null;
                        xDoc.Load(xmlLocation);
                        // A missing node makes SelectSingleNode return null, and InnerText then
                        // throws into the catch, so the method returns null. A missing file and
                        // unparsable XML also return null.
                        XmlNode cedDate = xDoc.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallContractEndDate");
                        // Dropping the dashes turns yyyy-MM-dd into the yyyyMMdd form used
                        // elsewhere, e.g. "2025-06-30" becomes "20250630".
                        return cedDate.InnerText.Replace("-", "");
                    }
                    catch
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in EntitlementCED(): " + e.Message);
                return null;
            }
        }

        /// <summary>
        /// Same file choice, resolver setting and null results as entitlementCED, but reads
        /// OverallWarrantyStartDate.
        /// </summary>
        public static string entitlementDate()
        {
            try
            {
                String xmlLocation = "";
                String appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                if (isTestNumber)
                {
                    xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\" + serialNumber + ".xml";
                }
                else
                {
                    xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\Entitlement.xml";
                }
                if (File.Exists(xmlLocation))
                {
                    try
                    {
                        XmlDocument xDoc = new XmlDocument();
                        xDoc.XmlResolver = null;
                        xDoc.Load(xmlLocation);
                        XmlNode startDate = xDoc.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallWarrantyStartDate");
                        return startDate.InnerText.Replace("-", "");
                    }
                    catch
                    {
                        return null;
                    }
                }
                else
                {
                    return null;
                }
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Exception in EntitlementDate(): " + e.Message);
                return null;
            }
        }

        public static string performESQuery()
        {
            // serialNumber and pNumber are null unless getSysInformation has run. The returned
            // Reply is the raw XML string that extractDate and extractCED parse.
            ESQuery query = new ESQuery(serialNumber, pNumber, CurrentLocation, getUser(), getWord());
            Program.logger.LogMessage(serialNumber + " " + pNumber + " " + CurrentLocation + " " + getUser());
            return query.Reply;
        }

        /// <summary>
        /// Queries any serial and product pair the caller supplies, with the same location and
        /// credentials. Unlike the no-argument form, it does not log the request.
        /// </summary>
        public static string performESQuery(string testSN, string testPN)
        {
            ESQuery query = new ESQuery(testSN, testPN, CurrentLocation, getUser(), getWord());
            return query.Reply;
        }

        public static string extractDate(string xmlData)
        {
            // Parses an in-memory reply instead of the cached file. Null xmlData makes the
            // StringReader constructor throw, and that, bad XML or a missing node all return null.
            try
            {
                XmlDocument xDoc = new XmlDocument();
                xDoc.XmlResolver = null;
                xDoc.Load(new StringReader(xmlData));

                XmlNode startDate = xDoc.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallWarrantyStartDate");
                return startDate.InnerText.Replace("-","");
            }
            catch
            {
                return null;
            }
        }

        public static string extractCED(string xmlData)
        {
            // Same parsing and null results as extractDate, but reads OverallContractEndDate and
            // removes its dashes.
            try
            {
                XmlDocument xDoc = new XmlDocument();
                xDoc.XmlResolver = null;
                xDoc.Load(new StringReader(xmlData));

                XmlNode cedDate = xDoc.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallContractEndDate");
                return cedDate.InnerText.Replace("-", "");
            }
            catch
            {
                return null;
            }
        }

        private static string getWord()
        {

            if (user == "hpwc")
            {
                // The digits 1, 3, 5, 7 and 9 are each turned into a space, then the string is
                // split on spaces and the pieces are joined again, which deletes those digits. For
                // example "a1b3c" becomes "a b c" and then "abc". All other characters are kept.
                String temp = "<HPWC_SERVICE_PASSWORD>".Replace('1', ' ').Replace('3', ' ').Replace('5', ' ').Replace('7', ' ').Replace('9', ' ');
                String[] words = temp.Split(' ');
                temp = "";
                for (int i = 0; i < words.Length; i++)
                {
                    temp += words[i];
                }
                return temp;
            }
            else
            {
                // Same digit removal, applied to the literal for every other account value.
                String temp = "<GARRIRA_SERVICE_PASSWORD>".Replace('1', ' ').Replace('3', ' ').Replace('5', ' ').Replace('7', ' ').Replace('9', ' ');
                String[] words = temp.Split(' ');
                temp = "";
                for (int i = 0; i < words.Length; i++)
                {
                    temp += words[i];
                }
                return temp;
            }
        }

        /// <summary>
        /// Only "hpwc" selects HPWC; every other value of user falls back to GARRIRA.
        /// </summary>
        private static string getUser()
        {
            if (user == "hpwc")
            {
                return "HPWC";
            }
            else
            {
                return "GARRIRA";
            }
        }

        public static bool isValidDate(String text)
        {
            // First applies GARRIRADate's format check, then rejects a date more than 180 days
            // before the serial-derived manufacture date.
            bool isValid = new GARRIRADate().isValidDate(text);


            if (isValid) //if it's in proper format, check against serial number manufacture date + 180 days
            {
                String manufactureDate = getSNManufactureDate();
                // When no manufacture date can be derived, only the format check applies.
                if (manufactureDate.Equals("00000000")) //do nothing, just return true
                {
                    return isValid;
                }

                GARRIRADate SNManDate = new GARRIRADate();
                SNManDate.setDate(manufactureDate);

                GARRIRADate test = new GARRIRADate();
                test.setDate(text);

                int days = 180;

                DateTime dateMan = SNManDate.getDate();
                // Example: manufacture date 20240601 and text 20231101. Adding 180 days gives
                // 20240429, which is earlier, so CompareTo is positive and the result is false.
                // Text 20231215 gives 20240612 and passes. A date exactly 180 days earlier still
                // passes.
                if ((dateMan.CompareTo(test.getDate().AddDays(days)) > 0))
                    isValid = false;
            }

            return isValid;
        }

        public static string getSNManufactureDate()
        {
            try
            {
                // Year digit and week come from the serial through extractYear and extractWeeks,
                // weeksToDate turns them into a date, and SNDays is added to it.
                if (serialNumber != null)
                {
                    GARRIRADate SNManDate = new GARRIRADate();
                    SNManDate.setDate(GARRIRADate.weeksToDate(extractYear(serialNumber), extractWeeks(serialNumber)));
                    SNManDate.addDays(SNDays);
                    return SNManDate.ToString();
                }

            }
            catch
            {
                // A short serial or non-digit characters land here. This path and a null serial
                // both fall through to "00000000" and clear isSerialNumberValid, but only this
                // path sets exitCode.
                Utilities.exitCode = 1;
            }

            Utilities.isSerialNumberValid = false;
            return "00000000";
        }

        public static int extractYear(string sn)
        {
            // The single digit at index 3 gives the year: 3–9 become 2003–2009 and 0–2 become
            // 2010–2012. For example "ABC5…" gives 2005 and "ABC1…" gives 2011. A serial shorter
            // than 4 characters, or a non-digit at that index, throws.
            int year = Convert.ToInt32(sn.Substring(3, 1));
            year += 2000;
            if (year < 2003)
            {
                year += 10;
            }
            return year;
        }

        public static int extractWeeks(string sn)
        {
            // The two characters at indexes 4–5 are read as the week number, so "ABC523…" gives
            // 23. The value is not range-checked here before it goes to weeksToDate.
            return Convert.ToInt32(sn.Substring(4, 2));
        }

        internal static string getRegPath()
        {
            // Base HKLM path for all warranty values. Callers append \GARRIRA\Warranty and, in
            // some cases, serialRegKey. It uses the same 64-bit prefix as getMainAppPath and
            // isCaslOutputValid.
            return @"Software\"+set64BitPath()+"MellaDor\\HPActiveSupport";
        }

        /// <summary>
        /// On a 64-bit system (SharedCommon.Is64BitSystem) Wow6432Node is inserted, so the keys read
        /// and written are those of the 32-bit registry view.
        /// </summary>
        static string set64BitPath()
        {
            try
            {
                // If the 64-bit check throws, the empty prefix is used.
                if (SharedCommon.Is64BitSystem)
                {
                    return @"Wow6432Node\";
                }
                else
                    return "";
            }
            catch
            {
                return "";
            }
        }

        public static string getCurrentDate()
        {
            // Converting a DateTime returns local now unchanged. The en-US culture fixes the
            // Gregorian calendar for the yyyyMMdd text, e.g. "20240315".
            DateTime now = Convert.ToDateTime(DateTime.Now,new CultureInfo("en-US"));
            return now.ToString("yyyyMMdd", new CultureInfo("en-US"));
        }

        public static string getExpiration()
        {
            String xmlLocation = "";
            String appData = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
            if (isTestNumber)
            {
                xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\" + serialNumber + ".xml";
            }
            else
            {
                xmlLocation = appData + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\Entitlement.xml";
            }
            // Same choice between the test file and the shared file as entitlementCED. A missing
            // file, bad XML or a missing node gives null.
            if (File.Exists(xmlLocation))
            {
                try
                {
                    XmlDocument xDoc = new XmlDocument();
                    xDoc.XmlResolver = null;
                    xDoc.Load(xmlLocation);
                    XmlNode endDate = xDoc.SelectSingleNode("/EsReply/CombinedUnitEntitlement/OverallWarrantyEndDate");
                    // Unlike the other readers, the dashes are kept, because getDaysPastExpiration
                    // parses this yyyy-MM-dd form.
                    return endDate.InnerText;
                }
                catch
                {
                    return null;
                }
            }
            else
            {
                return null;
            }
        }
        //expiration in yyyy-MM-dd format
        public static int getDaysPastExpiration(string expiration)
        {
            // A null expiration returns 0, the same value as the day of expiry itself.
            if (expiration == null)
            {
                return 0;
            }

            DateTime tempDate = convertDateFromHPES(expiration);
            // Positive once the date has passed and negative before it, with whole days truncated
            // toward zero. An expiry of "2024-03-10" checked at 10:00 on 2024-03-15 gives 5; an
            // expiry of "2024-03-17" gives -1.
            return Convert.ToDateTime(DateTime.Now, new CultureInfo("en-US")).Subtract(tempDate).Days;

        }

        static DateTime convertDateFromHPES(string date)
        {
            // Splits on '-' and reads the first three parts as year, month and day. Fewer parts
            // throw IndexOutOfRangeException, non-numbers throw FormatException and out-of-range
            // values throw ArgumentOutOfRangeException. getDaysPastExpiration catches none of
            // these.
            char[] delimiter = new char[] { '-' };
            string[] s = date.Split(delimiter);
            int year = Convert.ToInt32(s[0]);
            int month = Convert.ToInt32(s[1]);
            int day = Convert.ToInt32(s[2]);

            return new DateTime(year, month, day, normDate.Calendar);
        }
    }
    }
