/*
 * Command-line entry point that updates the warranty dates for this machine and appends the
 * outcome to an XML log. Main stops early while Windows setup is unfinished. It then makes sure
 * the support service is running, clears files from earlier runs and handles the first argument as
 * a switch. Unless a switch already handled the work, WarrantyDateService.run is called, and
 * prepareLogVars derives the end date and status that writeLog records. These steps hand data to
 * each other only through static fields on Utilities and WarrantyDateService.
 */
using System;
using System.IO;
using System.Globalization;
using System.Xml;
using System.Diagnostics;
using Microsoft.Win32;
using System.Threading;
using System.Collections;

using IXVEVO.SupportFramework.Common;
using IXVEVO.SupportFramework.Common.AppProperties;
using IXVEVO.SupportFramework.ServiceManager.Interfaces;
using IXVEVO.SupportFramework.Logging;


namespace BRIVAZA
{
    static class Program
    {
        /// <summary>
        /// Main sets this first; every static helper below that logs depends on it being assigned.
        /// </summary>
        internal static DebugLogger logger;
        private static String appdata = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
        /// <summary>
        /// Ends in a backslash because file names are appended to it directly.
        /// </summary>
        private static String path = appdata + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\";

        /// <summary>
        /// Main
        /// </summary>
        /// <param name="args">Arguments</param>
        [STAThread]
        private static void Main(string[] args)
        {
            logger = new DebugLogger();
            logger.LogMessage(" ");
            logger.LogMessage("Starting BRIVAZA");
            logger.LogMessage(" ");

            //check if machine is in setup(oobe) state
            if (IsPreinstall())
            {
                logger.LogMessage("Machine still in setup(oobe)...exiting.");
                // Every early stop in this program exits with code 0.
                Environment.Exit(0);
            }

            //check if dependent components are still running
            CheckService();

            //setup environment - warranty folders are created
            try
            {
                // A failure here is only logged and Main goes on; writeLog later does nothing if
                // the Warranty folder still does not exist.
                if (!Directory.Exists(path))
                {
                    Directory.CreateDirectory(path);
                }
                if (File.Exists(path + "HP_WSD.dat"))
                {
                    File.Delete(path + "HP_WSD.dat");
                }
                if (File.Exists(path + "HPCASL.dat"))
                {
                    File.Delete(path + "HPCASL.dat");
                }
                if (File.Exists(path + "WSLog.xml"))
                {
                    File.Delete(path + "WSLog.xml");
                }
                // This warLog.xml sits one folder above the one writeLog appends to, so that log
                // keeps its entries across runs.
                if (File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\MellaDor\\IXVEVO Support Framework\\warLog.xml"))
                {
                    File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) + "\\MellaDor\\IXVEVO Support Framework\\warLog.xml");
                }


            }
            catch (Exception e)
            {
                logger.LogMessage("Exception creating Warranty folder: " + e.Message);
            }

            bool isARGS = false;
            bool isTest = false;
            WarrantyDateService wsd = new WarrantyDateService();

            if (args.Length > 0)
            {
                logger.LogMessage("Argument = " + args[0]);
                // A user can also be given as a third and fourth argument next to another switch;
                // only the single value compared below is accepted, and it is stored in lower
                // case.
                if (args.Length > 2)
                {
                    if (args[2].ToLower() == "/u" || args[2].ToLower() == "-u")
                    {
                        if (args.Length > 3 && args[3].ToLower() == "hpwc")
                        {
                            Utilities.user = args[3].ToLower();
                        }
                    }
                }

                //Used to reset HP WSD registry entry
                if (args[0].ToLower() == "/r" || args[0].ToLower() == "-r")
                {
                    // After a reset, both the normal run and the log entry are skipped.
                    wsd.reset();
                    isARGS = true;
                    isTest = true;
                }
                //Used to reset HP WSD registry entry table
                else if (args[0].ToLower() == "/i" || args[0].ToLower() == "-i")
                {
                    // The normal run is skipped, but a log entry is still written, with lastCheck
                    // "4" and the dates read back from the registry.
                    wsd.initialize();
                    wsd.resetBODs();
                    wsd.setRegWSD(Utilities.getRegBoD());

                    WarrantyDateService.lastCheck = "4";
                    WarrantyDateService.bornOnDate = Utilities.getRegBoD();
                    WarrantyDateService.warrantyStartDate = Utilities.getRegWSD();
                    isARGS = true;
                }
                //Used to run tests from a file of serial and product numbers
                else if (args[0].ToLower() == "/f" || args[0].ToLower() == "-f")
                {
                    // Each line must hold a serial and a product number separated by one space; a
                    // line without a space makes nums[1] throw. Each line gets its own run and log
                    // entry, and the final run and log are skipped.
                    String filename = args[1];
                    ArrayList testSNs = readTestSNs(filename);
                    for (int i = 0; i < testSNs.Count; i++)
                    {
                        String[] nums = ((String)testSNs[i]).Split(' ');
                        String serialNum = nums[0];
                        String productNum = nums[1];

                        setVars(productNum, serialNum);
                        wsd.run();

                        Program.prepareLogVars();
                        writeLog(Utilities.serialNumber, Utilities.pNumber, WarrantyDateService.warrantyStatus, WarrantyDateService.lastCheck, WarrantyDateService.warrantyStartDate, WarrantyDateService.warrantyEndDate, WarrantyDateService.bornOnDate);
                    }
                    isARGS = true;
                    isTest = true;

                }

                //Used to run a single test - this will force the given sn and pn numbers
                else if (args[0].ToLower() == "/s" || args[0].ToLower() == "-s")
                {
                    // The argument has the form "serial:product"; a missing argument or colon
                    // throws. Both flags stay false, so the normal run and log follow with the
                    // forced numbers.
                    String s = args[1];
                    String[] nums = s.Split(':');
                    String serialNum = nums[0];
                    String productNum = nums[1];

                    setVars(productNum, serialNum);
                }
                //Used to set the user of WSD
                else if (args[0].ToLower() == "/u" || args[0].ToLower() == "-u")
                {
                    if (args.Length > 1 && args[1].ToLower() == "hpwc")
                    {
                        Utilities.user = args[1].ToLower();
                    }
                }
            }

            // By this point /s and /f have replaced both numbers; null and a single space are the
            // only values treated as missing.
            if (Utilities.pNumber == null || Utilities.serialNumber == null || Utilities.pNumber == " " || Utilities.serialNumber == " ")
            {
                logger.LogMessage("Serial number or Product number do not exist in Bios...exiting");
                Environment.Exit(0);
            }
            else
            {
                // Will bypass run() if argument was ARGS
                if (!isARGS)
                {
                    wsd.run();
                }

                // Will bypass log if argument was TEST
                if (!isTest)
                {
                    Program.prepareLogVars();
                    writeLog(Utilities.serialNumber, Utilities.pNumber, WarrantyDateService.warrantyStatus, WarrantyDateService.lastCheck, WarrantyDateService.warrantyStartDate, WarrantyDateService.warrantyEndDate, WarrantyDateService.bornOnDate);
                }
            }

        }

        //Used to find whether the machine is still in setup. Warranty functionality aborts if in preinstall
        private static bool IsPreinstall()
        {
            // Setup counts as in progress only when ImageState exists, is non-empty and differs
            // from IMAGE_STATE_COMPLETE. A missing key, a missing or empty value, or any registry
            // error counts as not in setup.
            try
            {
                if (Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Setup\\State") != null)
                {
                    string sImageState = "";
                    sImageState = (string)Microsoft.Win32.Registry.LocalMachine.OpenSubKey("Software\\Microsoft\\Windows\\CurrentVersion\\Setup\\State").GetValue("ImageState", "");
                    if (!String.IsNullOrEmpty(sImageState))
                    {
                        if (sImageState == "IMAGE_STATE_COMPLETE")
                        {
                            return false;
                        }
                        else
                        {
                            return true;
                        }
                    }
                    return false;
                }
            }
            catch
            {
            }
            return false;
        }

        //Used to make sure BRIVAZA depencies are running.
        private static void CheckService()
        {
            // If the service is stopped, the task program is started and awaited, and then the
            // service is polled every ten seconds with no time limit. An exception from the
            // service interface itself is only logged, and Main continues.
            try
            {
                ServiceInterface SI = new ServiceInterface();

                if (!SI.IsServiceStarted())
                {
                    try
                    {
                        StartService();
                    }
                    catch
                    {
                        logger.LogMessage("Error starting service...exiting.");
                        Environment.Exit(0);
                    }
                    while (!SI.IsServiceStarted())
                    {
                        Thread.Sleep(10000);
                    }
                }
            }
            catch
            {
                logger.LogMessage("Exception in CheckService(): Service may not be running.");
            }

        }

        //Used to restart service if stopped, used in checkservice method
        private static void StartService()
        {
            try
            {
                Process child = new Process();
                // Runs the task program from the main application folder with "/Run" in a hidden
                // window and waits for it to exit; any failure ends the whole process here.
                child.StartInfo = new ProcessStartInfo(IXVEVO.SupportFramework.Common.AppProperties.SupportAssistantCommon.MainAppPath + "GARRIRA_Tasks.exe", "/Run") { WindowStyle = ProcessWindowStyle.Hidden };

                child.Start();
                child.WaitForExit();
            }
            catch
            {
                logger.LogMessage("Error starting service...exiting.");
                Environment.Exit(0);
            }
        }

        /// <summary>
        /// Used to set the variables if the user wants to use test mode.
        /// </summary>
        /// <param name="productNum">Product Number</param>
        /// <param name="serialNum">Serial Number</param>
        public static void setVars(String productNum, String serialNum)
        {
            // Marks test mode and puts the forced numbers into the static fields that Main later
            // passes to writeLog; a registry key is also created for the serial number.
            Utilities.isTestNumber = true;
            Utilities.serialRegKey = "\\" + serialNum;
            Utilities.serialNumber = serialNum;
            Utilities.pNumber = productNum;
            Utilities.createRegKeySN(serialNum);

        }

        /// <summary>
        /// Used to read the file that contains SN and PN
        /// </summary>
        /// <param name="filename">full file path</param>
        /// <returns></returns>
        public static ArrayList readTestSNs(String filename)
        {
            // Every line is kept, including blank ones; a missing file ends the process instead of
            // returning an empty list.
            ArrayList lines = new ArrayList();

            if (File.Exists(filename))
            {
                TextReader tr = new StreamReader(filename);

                String line = "";
                while ((line = tr.ReadLine()) != null)
                {
                    lines.Add(line);
                }
                tr.Close();
            }
            else
            {
                logger.LogMessage("Test File does not exist, exiting");
                Environment.Exit(0);
            }

            return lines;
        }

        /// <summary>
        /// This method prepares the variables to log the results of succesful run of WSD
        /// </summary>
        public static void prepareLogVars()
        {
            // Dashes are removed, so "2016-03-10" is written to the registry and logged as
            // "20160310". A null end date gives status "2", a positive count of days past
            // expiration gives "0", and anything else gives "1".
            String warrantyEndDate = Utilities.getExpiration();

            if (warrantyEndDate != null)
            {
                Utilities.writeGARRIRA_Registry("WED", warrantyEndDate.Replace("-", ""));
                WarrantyDateService.warrantyEndDate = warrantyEndDate.Replace("-", "");
            }

            if (warrantyEndDate == null)
            {
                WarrantyDateService.warrantyEndDate = null;
                WarrantyDateService.warrantyStatus = "2";
            }
            else if (Utilities.getDaysPastExpiration(warrantyEndDate) > 0)
            {
                WarrantyDateService.warrantyStatus = "0";
            }
            else
            {
                WarrantyDateService.warrantyStatus = "1";
            }
        }

        /// <summary>
        /// This method writes the WSD results into the LocalAppData Warranty\warLog.xml file.
        /// </summary>
        /// <param name="serialnumber"></param>
        /// <param name="productnumber"></param>
        /// <param name="warrantystatus"></param>
        /// <param name="lastcheck"></param>
        /// <param name="warrantystartdate"></param>
        /// <param name="warrantyenddate"></param>
        /// <param name="bornondate"></param>
        public static void writeLog(String serialnumber, String productnumber, String warrantystatus, String lastcheck, String warrantystartdate, String warrantyenddate, String bornondate)
        {

            // Each call appends one War element, with the current date as an attribute and seven
            // name/value attribute children, to the root of the log.
            if (Directory.Exists(path))
            {
                String warLogFolder = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData);
                String warLogPath = warLogFolder + "\\MellaDor\\IXVEVO Support Framework\\Warranty\\" + "warLog.xml";

                XmlDocument xmlDoc = new XmlDocument();
                // Without a resolver, Load does not fetch external DTDs or entities.
                xmlDoc.XmlResolver = null;

                if (!File.Exists(warLogPath))
                {
                    // Closing the writer closes the open element, so a new log starts as an empty
                    // Warranty root.
                    XmlTextWriter textWriter = new XmlTextWriter(warLogPath, System.Text.Encoding.UTF8);
                    textWriter.WriteProcessingInstruction("xml", "version='1.0' encoding='UTF-8'");
                    textWriter.WriteStartElement("Warranty");
                    textWriter.Close();
                }
                // The whole log is loaded and saved again on every call, so this step takes longer
                // as the log grows.
                xmlDoc.Load(warLogPath);

                XmlNode rootNode = xmlDoc.DocumentElement;

                XmlNode warNode = xmlDoc.CreateElement("War");
                XmlAttribute date = xmlDoc.CreateAttribute("date");
                date.Value = Utilities.getCurrentDate();
                warNode.Attributes.Append(date);

                XmlNode serialNode = xmlDoc.CreateElement("attribute");
                XmlAttribute serialname = xmlDoc.CreateAttribute("name");
                serialname.Value = "SerialNumber";
                XmlAttribute serialvalue = xmlDoc.CreateAttribute("value");
                serialvalue.Value = serialnumber;
                serialNode.Attributes.Append(serialname);
                serialNode.Attributes.Append(serialvalue);
                warNode.AppendChild(serialNode);

                XmlNode productNode = xmlDoc.CreateElement("attribute");
                XmlAttribute productname = xmlDoc.CreateAttribute("name");
                productname.Value = "ProductNumber";
                XmlAttribute productvalue = xmlDoc.CreateAttribute("value");
                productvalue.Value = productnumber;
                productNode.Attributes.Append(productname);
                productNode.Attributes.Append(productvalue);
                warNode.AppendChild(productNode);

                XmlNode lastcheckNode = xmlDoc.CreateElement("attribute");
                XmlAttribute lastcheckname = xmlDoc.CreateAttribute("name");
                lastcheckname.Value = "LastCheck";
                XmlAttribute lastcheckvalue = xmlDoc.CreateAttribute("value");
                lastcheckvalue.Value = lastcheck;
                lastcheckNode.Attributes.Append(lastcheckname);
                lastcheckNode.Attributes.Append(lastcheckvalue);
                warNode.AppendChild(lastcheckNode);


                XmlNode warrantystatusNode = xmlDoc.CreateElement("attribute");
                XmlAttribute warrantystatusname = xmlDoc.CreateAttribute("name");
                warrantystatusname.Value = "WarrantyStatus";
                XmlAttribute warrantystatusvalue = xmlDoc.CreateAttribute("value");
                warrantystatusvalue.Value = warrantystatus;
                warrantystatusNode.Attributes.Append(warrantystatusname);
                warrantystatusNode.Attributes.Append(warrantystatusvalue);
                warNode.AppendChild(warrantystatusNode);

                XmlNode warStartNode = xmlDoc.CreateElement("attribute");
                XmlAttribute warStartname = xmlDoc.CreateAttribute("name");
                warStartname.Value = "WarrantyStartDate";
                XmlAttribute warStartvalue = xmlDoc.CreateAttribute("value");
                warStartvalue.Value = warrantystartdate;
                warStartNode.Attributes.Append(warStartname);
                warStartNode.Attributes.Append(warStartvalue);
                warNode.AppendChild(warStartNode);

                XmlNode warEndNode = xmlDoc.CreateElement("attribute");
                XmlAttribute warEndname = xmlDoc.CreateAttribute("name");
                warEndname.Value = "WarrantyEndDate";
                XmlAttribute warEndvalue = xmlDoc.CreateAttribute("value");
                warEndvalue.Value = warrantyenddate;
                warEndNode.Attributes.Append(warEndname);
                warEndNode.Attributes.Append(warEndvalue);
                warNode.AppendChild(warEndNode);

                XmlNode boDateNode = xmlDoc.CreateElement("attribute");
                XmlAttribute boDatename = xmlDoc.CreateAttribute("name");
                boDatename.Value = "BornOnDate";
                XmlAttribute boDatevalue = xmlDoc.CreateAttribute("value");
                if (bornondate == "" || bornondate == null)
                {
                    // A missing born-on date is logged as "20000101", the same value
                    // GARRIRADate.isValid reports as not set.
                    bornondate = "20000101";
                }

                boDatevalue.Value = bornondate;
                boDateNode.Attributes.Append(boDatename);
                boDateNode.Attributes.Append(boDatevalue);
                warNode.AppendChild(boDateNode);

                rootNode.AppendChild(warNode);
                xmlDoc.Save(warLogPath);

                // Loops while the saved file is not visible and returns once the seconds part of
                // the elapsed time exceeds five.
                DateTime timer = Convert.ToDateTime(DateTime.Now, new System.Globalization.CultureInfo("en-US"));
                while (!File.Exists(warLogPath))
                {
                    System.TimeSpan ts;
                    ts = Convert.ToDateTime(DateTime.Now, new System.Globalization.CultureInfo("en-US")).Subtract(timer);
                    if (ts.Seconds > 5)
                    {
                        return;
                    }
                }
            }
        }
    }
}
