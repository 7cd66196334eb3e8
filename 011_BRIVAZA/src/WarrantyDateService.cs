using System;
using System.Linq;
using System.Threading;
using System.Diagnostics;
using Microsoft.Win32;
using System.Security.Principal;
using System.Xml.Serialization;
using System.Management;
using IXVEVO.SupportFramework.Logging;
using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.ServiceManager;
using System.Windows.Forms;
using IXVEVO.SupportFramework.Utilities.Environment;
using System.Security.Cryptography;
using System.Globalization;


namespace BRIVAZA
{
    class WarrantyDateService
    {
        //Class variables:
        private static string appdata = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
        private static string path = appdata + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\";
        private static bool updateBiosBoD = false;
        private static bool regInitialized = false;
        /// <summary>
        /// This is a named system mutex, so separate processes serialise run() as well as threads
        /// within one process. run() releases it in its finally block, also when an exception is
        /// thrown.
        /// </summary>
        static Mutex mut = new Mutex(false, "MutexWSD");
        //Server class variables:
        private static string biosBoD;
        private static string regBoD;
        private static string win8BoD;
        private static string regWSD;
        private static string esWSD;
        private static string esCED;

        public static string warrantyStartDate;
        public static string warrantyEndDate;
        public static string bornOnDate;
        public static string warrantyStatus;
        public static string lastCheck;

        //Constructor
        public WarrantyDateService()
        {
            Utilities.getSysInformation();
        }

        //Run: WSD server
        public void run()
        {
            try
            {
                //Enter mutex:
                mut.WaitOne();
                Program.logger.LogMessage("Process: " + Process.GetCurrentProcess().Id.ToString() + " has entered the mutex.");

                //If registry is not already initialized, initialize it.
                if (!Utilities.isTestNumber && regInitialized == false)
                {
                    Utilities.InitializeRegistry();
                }

                //Get All BoDs from Registry and the BIOS.
                getAllBoDs();

                //Get the Warranty Start Date from the Registry.
                regWSD = Utilities.getRegWSD();

                //If it is not a test number:
                if (!Utilities.isTestNumber)
                {
                    //Check if Bios BOD is valid.  If not, initialize BoDs.
                    if (isBiosBoDValid() == false) //If BIOS BoD is not valid.
                    {
                        Program.logger.LogMessage("Bios BOD is invalid: should initialize BODs.");
                        initializeBoD();
                    }
                    else
                    {
                        Program.logger.LogMessage("Bios BOD is valid.");
                    }
                }

                //Check if The user has opted in, or has been asked (true) to share all data with HP.
                bool optin = canSendInfo();
                // This is read before any call on this run, so a query made now will not be seen
                // as already done.
                bool esCalled = esAlreadyAccessed();

                bool esResult = true;
                bool noNeedCheck = false;

                Program.logger.LogMessage("optin = " + optin);
                Program.logger.LogMessage("ES has already been accessed: " + esCalled);

                //Only access the Entitlement Service if a user has already consented in the UI or Registry.
                if (optin == true)
                {
                    //If called is false, an entry has not yet been made for this serial number in the Registry.
                    //In this case, call Entitlement Service and initialize an entry in the Registry for WSD and WSD_Check.
                    if (esCalled == false)
                    {
                        esResult = callEntitlementService();
                        Program.logger.LogMessage("esResult = " + esResult.ToString());

                        //HPEWS_Status: Tells whether or not WSD server accessed Entitlement Service.
                        //0 = WSD server was unable to communicate with Entitlement Service.
                        //1 = WSD server successfully communicated with Entitlement Service.
                        //WSD_Source: Tells what method determined warranty start date.
                        //0 = date was not retrieved from any of the following methods below.
                        //3 = date was retrieved from querying Entitlement Service.
                        if (esResult == true)
                        {
                            Utilities.writeGARRIRA_Registry("HPEWS_Status", "1");
                            Utilities.writeGARRIRA_Registry("WSD_Source", "3");
                        }
                        else
                        {
                            Utilities.writeGARRIRA_Registry("HPEWS_Status", "0");
                            Utilities.writeGARRIRA_Registry("WSD_Source", "0");
                        }
                        Utilities.writeGARRIRA_Registry("User_Check_Date", Utilities.getCurrentDate());
                        // This marks that lastCheck was already set by callEntitlementService, so
                        // the default "4" below must not overwrite it.
                        noNeedCheck = true;
                    }
                    //If called is true, an entry already exists in the Registry for this serial number.  In this case,
                    //read the entitlement values saved earlier.
                    else
                    {
                        //Get ED from XML.  If XML doesn't exist, or there is an error reading it, return null.
                        esWSD = Utilities.entitlementDate();
                        //Get CED from XML.  If XML doesn't exist, or there is an error reading it, return null.
                        esCED = Utilities.entitlementCED();
                    }
                }
                //End of Entitlement Service block.

                //If ES was successfully called:
                if (esResult == true)
                {
                    // esResult starts as true, so this branch also runs when ES was already
                    // accessed earlier, using the esWSD read back from the XML. If that read gave
                    // null, there is nothing to restore and CED and WSD are left as they are.
                    if (optin == true && esWSD != null)
                    {
                        //Set RegCED value to whatever ES returned was the CED.
                        setRegCED(esCED);
                        //If WSD registry value is not the same, reset it to whatever esWSD is.
                        if (esRegCompare() == false)
                        {
                            Program.logger.LogMessage("resetting regWSD based on ES...");
                            setRegWSD(esWSD);
                            Utilities.writeGARRIRA_Registry("WSD_Source", "3");
                        }
                    }
                }

                //If BoDs are different, reset all to min BoD.
                if (!compareBoDs())
                {
                    resetBODs();
                }

                // lastCheck stays as callEntitlementService left it only when the service was
                // called on this run. In every other case it becomes "4".
                if (noNeedCheck == false)
                {
                    lastCheck = "4";
                }

                //Due to a Windows bug, WSD value is completely wiped from the registry sometimes.
                if (regWSD == "" || regWSD == null || regWSD == "00000000" || regWSD == " ")
                {
                    setRegWSD(regBoD);
                    regWSD = regBoD;
                }

                //Set class variables as necessary.
                warrantyStartDate = regWSD;
                bornOnDate = regBoD;

                Program.logger.LogMessage("Process: " + System.Diagnostics.Process.GetCurrentProcess().Id.ToString() + " is releasing the mutex.");
            }
            catch (Exception w)
            {
                Program.logger.LogMessage("Run: " + w.Message);
            }
            finally
            {
                //Process exiting, so release the mutex:
                mut.ReleaseMutex();
            }
        }

        //Reset the warranty values if hotkey is hit in Diagnostic Framework:
        public void reset()
        {
            try
            {
                Program.logger.LogMessage("Entered reset method");

                if (resetFileExists())
                {
                    Program.logger.LogMessage("Reset file exists");
                    //If the reset file exists, reset the BIOS BoD and delete the warranty folder.
                    updateBiosBoD = true;
                    // This uses a fixed date rather than the minimum of the others. It is written
                    // to firmware because updateBiosBoD was set just above.
                    setBiosBoD("20000101");
                    Utilities.deleteWarrantyFolder();
                }
                else
                {
                    Program.logger.LogMessage("Reset file does not exist");
                }

                // regWSD and biosBoD are whatever the last run() or getAllBoDs left in these
                // statics. Neither is re-read here.
                warrantyStartDate = regWSD;
                bornOnDate = biosBoD;
                lastCheck = "4"; //Reset these values, as if they were called for the first time.
            }
            catch (Exception y)
            {
                Program.logger.LogMessage("Reset: " + y.Message);
            }
        }

        public void initialize()
        {
            try
            {
                Utilities.InitializeRegistry(); 
                regInitialized = true;
                //Get all the BoDs.
                getAllBoDs();
                if (isBiosBoDValid() == false)
                {
                    initializeBoD();
                }              
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("Initialize: " + e.Message);
            }
        }

        //Reset all BoDs to the minimum of BIOS, Registry, and Windows 8 BOD.
        public void resetBODs()
        {
            try
            {
                Program.logger.LogMessage("resetting BoDs...");
                String bod;
                // The order of the two calls does not matter, since the minimum over three dates
                // is the same either way.
                bod = getMinBoD(biosBoD, regBoD);
                bod = getMinBoD(bod, win8BoD);
                // The flag is set only when the minimum differs from the current firmware value,
                // so firmware is not rewritten needlessly. It is never cleared here, so it stays
                // true for later calls in the same process.
                if (bod != biosBoD)
                {
                    updateBiosBoD = true;
                }
                setRegBoD(bod);
                setBiosBoD(bod);
            }
            catch (Exception e)
            {
                Program.logger.LogMessage("ResetBODs: " + e.Message);
            }
        }

        //Was the shortcut to reset the warranty pressed?
        private bool resetFileExists()
        {
            // The reset only counts when the file's checksum equals this exact value. Merely
            // having a file with that name is not enough.
            if (Utilities.GetChecksum("warrantyResetTest.txt") == "9B579C3C1560CF4437BDA329A29BCDCF57167D9D4C3F4DA2CC06B782DB6F163F")
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private bool isBiosBoDValid()
        {
            if (Utilities.isValidDate(biosBoD))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        //Initialize all BoDs: Assign Bios BoD and GARRIRA_Registry BoD to the earliest
        //of today's date, the Win8 Born Date, and the Registry BoD.
        private void initializeBoD()
        {
            // The culture is fixed so the format always yields Gregorian digits. Today's date is
            // an upper bound, so a new machine with no other valid BoD gets today as its born-on
            // date.
            string today = System.DateTime.Now.ToString("yyyyMMdd", new CultureInfo("en-US"));
            Program.logger.LogMessage("Today's date: " + today);
            String bod;
            bod = getMinBoD(today, win8BoD);
            bod = getMinBoD(bod, regBoD);
            Program.logger.LogMessage("bod after getMin: " + bod);

            updateBiosBoD = true;
            setRegBoD(bod);
            setBiosBoD(bod);
        }

        private bool canSendInfo()
        {
            string optin = Utilities.getOptin();
            if (optin == "1")
            {
                return true;
            }
            else
            {
                //If the Optin is not already set anywhere, check OptinOnce to see if the UI has already determined
                //that the user has selected "Yes" to the question: "Check for Warranty Updates?"
                string optinOnce = Utilities.getOptinOnce();
                if (optinOnce == "1")
                {
                    Microsoft.Win32.RegistryKey rk = Microsoft.Win32.Registry.CurrentUser;
                    Microsoft.Win32.RegistryKey subKey;
                    try
                    {
                        subKey = rk.OpenSubKey(@"software\MellaDor\GARRIRA\Warranty", true);
                        // OptinOnce is a one-shot consent. It is cleared even though the query has
                        // not happened yet, and true is still returned if the clear fails.
                        subKey.SetValue("OptinOnce", "0"); //Only want this to happen once, so reset it to not enabled.
                    }
                    catch (Exception e)
                    {
                        Program.logger.LogMessage("Exception in canSendInfo(): " + e.Message);
                    }
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        //The Last_Check value is only set to 0 when the server has already contacted ES for this serial number. 
        //Therefore, if the value is not 0, it has not been set yet.  If it has already been set, ES has already
        //been accessed and therefore should not be accessed again.
        private bool esAlreadyAccessed()
        {
            // Only a Last_Check of 0 means ES was already queried. Any other value lets the
            // service be queried again.
            if (Utilities.getLastCheck() == 0)
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        //Call Entitlement service once with your info and either determine the last contract date or
        //determine that the contract date has not already been determined.
        private bool callEntitlementService()
        {
            Stopwatch stopWatch = Stopwatch.StartNew();
            string ESXML = Utilities.performESQuery();
            stopWatch.Stop();
             // Get the elapsed time as a TimeSpan value.
            TimeSpan ts = stopWatch.Elapsed;
            Program.logger.LogMessage("Time taken for ESQuery: " + ts.ToString());

            if (ESXML == null)
            {
                Program.logger.LogMessage("ESXML = null.");
                // A null reply is told apart by connectivity. "1" means online but no answer came
                // back, and "0" means offline.
                if (Network.IsInternetConnected())
                {
                    lastCheck = "1";
                }
                else
                {
                    lastCheck = "0";
                }
                return false;
            }
            String esdate = Utilities.extractDate(ESXML);
            esCED = Utilities.extractCED(ESXML);
            Program.logger.LogMessage("esdate = " + esdate);

            if (Utilities.isValidDate(esdate))
            {
                //For testing purposes, write the XML under the serial number.
                if (Utilities.isTestNumber == true)
                {
                    // Test serials each get their own file, so entries for different serial
                    // numbers do not overwrite one another in Entitlement.xml.
                    Utilities.write(path + Utilities.serialNumber + ".xml", ESXML);
                }
                else
                {
                    //Write the XML obtained from entitlement:
                    Utilities.write(path + "Entitlement.xml", ESXML);
                }
                //Change the reg value to current date:
                Utilities.writeGARRIRA_Registry("WSD_Check", Utilities.getCurrentDate());
                //Keep class copy of esWSD to compare later if necessary:
                esWSD = esdate;
                lastCheck = "3"; //Called and successfully communicated with Entitlement Service.
                return true;
            }
            else
            {
                // An invalid date leaves WSD_Check unchanged, while the raw reply is kept in a
                // separate file for inspection.
                Utilities.write(path + "EntitlementErr.xml", ESXML);
                lastCheck = "2"; //Called Entitlement Service, but invalid date returned.
                return false;
            }
        }

        //Retrieve ESWSD, the date returned by Entitlement Service; The XML must exist for this function to work.
        //Compare ES Date to existing Date in Registry:
        private bool esRegCompare()
        {
            // This re-reads the registry so that the comparison uses the stored value rather than
            // the copy taken at the start of run().
            regWSD = Utilities.getRegWSD();

            //If XML hasnt been created, nothing to compare.
            if (esWSD == null)
                return false;
            else if (esWSD.Equals(regWSD))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        private void setRegCED(String date)
        {
            Utilities.writeGARRIRA_Registry("CED", date);
        }

        public void setRegWSD(String date)
        {
            Utilities.writeGARRIRA_Registry("WSD", date);
            //Update static variables to current values:
            regWSD = date;
        }

        private void setRegBoD(String date)
        {
            // Test numbers keep the value only in memory, so the registry is left untouched for
            // them.
            if (!Utilities.isTestNumber) //If it is a test number, do not test Registry.
            {
                Utilities.writeGARRIRA_Registry("Born_On_Date", date);
            }
            //Update static variables to current values:
            regBoD = date;
        }

        private void setBiosBoD(String BoD)
        {
            // The firmware date is only written, and biosBoD only updated, when updateBiosBoD was
            // set beforehand. Without the flag this call does nothing, which is why reset,
            // initializeBoD and resetBODs set it before calling here.
            if (updateBiosBoD)
            {
                DateTime datetime = Utilities.convertToDate(BoD);
                Utilities.setCASLdate(datetime);
                //Update static variables to current values:
                biosBoD = BoD;
            }
        }

        //Query all BoDs
        private void getAllBoDs()
        {
            //In Win8, if it returns a null value, set it to 00000000 to indicate an invalid date.
            GARRIRADate casldate = Utilities.getCASLdate();
            if (casldate == null)
            {
                // "00000000" is the sentinel that getMinBoD and isValidDate treat as no date at
                // all.
                biosBoD = "00000000";
            }
            //Otherwise, set it to whatever it is.
            else
            {
                biosBoD = casldate.ToString();
            }
            regBoD = Utilities.getRegBoD();
            Program.logger.LogMessage("RegBoD = " + regBoD);
            win8BoD = Utilities.getWin8BoD();
            Program.logger.LogMessage("Win8BoD = " + win8BoD);
        }

        //Compare all BoDs:
        private bool compareBoDs()
        {
            // The BoDs only count as in line when BIOS and registry match exactly as strings and
            // the registry date is not later than the Win8 date. For example, 20130105 against a
            // Win8 date of 20121220 is out of line, so the caller resets all three to 20121220.
            if ((biosBoD == regBoD) && (regLessThanWin8()))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        //Check if the Registry BoD is less than the Windows 8 BoD.
        //Note: Do not compare for equality because this method is specifically
        //to check if a user has a win8 laptop.
        //--If regBoD < win8BoD, it is a win8 laptop and should return true.
        //--If regBoD > win8BoD, it is NOT a win8 laptop and should return false.
        private bool regLessThanWin8()
        {
            // A missing Win8 BoD of "00000000" makes getMinBoD return regBoD, so this counts as
            // true. Equal dates also count as true.
            if (regBoD == getMinBoD(regBoD, win8BoD))
            {
                return true;
            }
            else
            {
                return false;
            }
        }

        //Check the min between the two dates.  If date1 < date2, return date1, else ret date2
        private String getMinBoD(String date1, String date2)
        {
            //If BoD1 is invalid, but BoD2 is valid, BoD1 should now be BoD2.
            if (date1 == "00000000" && date2 != "00000000")
            {
                return date2;
            }
            //If BoD2 is invalid, but BoD1 is valid, BoD2 should now be BoD1.
            if (date2 == "00000000" && date1 != "00000000")
            {
                return date1;
            }
            //Otherwise, they are both valid, so proceed with min function.
            DateTime d1 = Utilities.convertToDate(date1);
            DateTime d2 = Utilities.convertToDate(date2);
            Program.logger.LogMessage("Date1: " + d1.ToString());
            Program.logger.LogMessage("Date2: " + d2.ToString());
            // CompareTo returns a negative number, not necessarily -1, when d1 is earlier. On
            // equal dates d2 is returned, which is the same date anyway. Both results are
            // re-formatted as yyyyMMdd, so the output can differ in form from an input string even
            // when the date is unchanged.
            int c = d1.CompareTo(d2);
            if (c == -1)
            {
                return d1.ToString("yyyyMMdd", new CultureInfo("en-US"));
            }
            return d2.ToString("yyyyMMdd", new CultureInfo("en-US"));
        }
    }
}
