/*
 * Holds one calendar date that is parsed from eight-digit yyyyMMdd text and kept at midnight.
 * readDate chooses where the text comes from based on fileLocation. It can be a plain file, a file
 * on a volume with no drive letter reached through a mount folder, or the service interface. Every
 * source passes its text to setDate, which keeps the date only if isValidDate accepts it and
 * otherwise stores the default DateTime. isWritable and GetDriveLetter rewrite a location that
 * starts with a volume label so that it starts with a drive letter or a mount folder under the
 * system drive. weeksToDate builds a yyyyMMdd string from a year and a week count.
 */
using System;
using System.Text;
using System.IO;
using System.Management;
using IXVEVO.SupportFramework.ServiceManager.Interfaces;

using System.Globalization;

namespace BRIVAZA
{
    class GARRIRADate
    {
        /// <summary>
        /// All dates are built with this fixed en-US calendar, so parsing and formatting do not
        /// depend on the culture of the machine.
        /// </summary>
        private static DateTimeFormatInfo normDate = new CultureInfo("en-US").DateTimeFormat;
        private string fileLocation;
        /// <summary>
        /// Starts as the default DateTime (0001-01-01), which isValid reports as not set; setDate
        /// also falls back to this value on bad input.
        /// </summary>
        private DateTime dateValue;
        private bool ASLInstalled = true;
        private bool isReg = false;
		
        public GARRIRADate()
        {}

        public GARRIRADate(DateTime date)
        {
           // Keeps only year, month and day, so the time is midnight like the dates setDate
           // builds; compare uses Equals on the whole DateTime and relies on this.
           dateValue = new DateTime(date.Year, date.Month, date.Day, normDate.Calendar);
        }

        public GARRIRADate(String path)
        {
            fileLocation = path;
        }

        /// <summary>
        /// Only the flag is set and fileLocation stays null, so readDate, isWritable and stripLabel
        /// throw until FileLocation is assigned.
        /// </summary>
        public GARRIRADate(bool isRegEntry)
        {
            isReg = isRegEntry;
        }

        public string FileLocation
        {
            get
            {
                return fileLocation;
            }
            set
            {
                fileLocation = value;
            }
        }

        public bool isRegistryEntry()
        {
            return isReg;
        }

        /// <summary>
        /// Locations under a "&lt;label&gt;_mountBRIVAZA\" folder are read from the recovery volume
        /// through a mount point. Any other location is read as a plain file. A plain file that
        /// does not exist leaves dateValue unchanged.
        /// </summary>
        public void readDate()
        {		
			// found on _mountBRIVAZA folder
            if (fileLocation.Contains("_mountBRIVAZA\\"))
            {
                // isASLInstalled returns true unless constructing the service interface throws;
                // that exception is caught here and sends readDate to the direct-mount branch.
                try
                {
                    ASLInstalled = this.isASLInstalled();

                }
                catch
                {
                    ASLInstalled = false;
                }

                if (ASLInstalled)
                {
                    this.readDateASLInstalled();
                }
                else
                {
                    // The label before "_mountBRIVAZA" selects the volume. MountDrives mounts it,
                    // reads its date file and unmounts it, returning "" when the volume or file is
                    // missing, and setDate turns "" into the default date.
                    String mountFolder = extractMountFolder(fileLocation);
                    MountDrives md = new MountDrives(mountFolder);
                    String dvalue = md.ReadFile();
                    setDate(dvalue);
                }
            }

            else
            {
                if (File.Exists(fileLocation))
                {
                    String line;
                    StreamReader sf = null;

                    try
                    {
                        // The whole file is passed to setDate, so the file must hold exactly the
                        // eight digits; a trailing newline makes the length differ from 8 and the
                        // default date is stored.
                        sf = new StreamReader(fileLocation, Encoding.Default);
                        line = sf.ReadToEnd();
                        setDate(line);
                    }
                    finally
                    {
                        // This runs even when the read throws; setDate catches its own errors, so
                        // any exception that reaches this point comes from opening or reading the
                        // file.
                        if (sf != null)
                        {
                            sf.Close();
                        }
                    }
                }
            }
		}

        /// <summary>
        /// Takes the same setDate path as the other sources, so a failed or empty read gives the
        /// default date.
        /// </summary>
        private void readDateASLInstalled()
        {
            ServiceInterface si = new ServiceInterface();
            String dvalue = si.readMount(extractMountFolder(fileLocation));
            setDate(dvalue);
        }

        public bool isWritable()
        {
            // If the first path segment contains a colon, as in "C:\x.dat", the location already
            // has a drive and counts as writable. Otherwise the segment is a volume label that
            // GetDriveLetter resolves, rewriting fileLocation as it does so. Only an unknown label
            // returns "" and makes this false.
            String stripl = stripLabel();
            if (!stripl.Contains(":"))
            {
                stripl = GetDriveLetter(stripl);
            }
            else
            {
                return true;
            }
            if (stripl.Equals(""))
                {
                    return false;
                }
            return true;
        }
        

        internal void setDate(String text)
        {
            try
            {
                // isValidDate has already parsed and range-checked the same text, so the parse
                // below cannot fail on the accepted path. For example, "20150310" becomes 10 March
                // 2015 at midnight.
                if (isValidDate(text))
                {
                    int year = Convert.ToInt32(text.Substring(0, 4));
                    int month = Convert.ToInt32(text.Substring(4, 2));
                    int day = Convert.ToInt32(text.Substring(6, 2));

                    dateValue = new DateTime(year, month, day, normDate.Calendar);
                }
                else
                {
                    dateValue = new DateTime();
                }
            }
            catch
            {
                dateValue = new DateTime();
            }

        }

        public bool isValidDate(String text)
        {
            try
            {
                // Null text throws here and the catch returns false. Examples: "20000102" passes;
                // "20000101" and "19991231" fail the range check; "20150230" fails because the
                // DateTime constructor throws for 30 February.
                if (text.Length != 8)
                {
                    return false;
                }

                int year = Convert.ToInt32(text.Substring(0, 4));
                int month = Convert.ToInt32(text.Substring(4, 2));
                int day = Convert.ToInt32(text.Substring(6, 2));

                DateTime tmpDate = new DateTime(year, month, day, normDate.Calendar);

                //must not be future date
                if (tmpDate.CompareTo(Convert.ToDateTime(DateTime.Now, new System.Globalization.CultureInfo("en-US"))) == 1)
                {
                    return false;
                }

                //must be after 2000-01-01
                if (tmpDate.Year < 2000 || (tmpDate.Year == 2000 && tmpDate.Month == 1 && tmpDate.Day == 1))
                {
                    return false;
                }

                return true;
            }
            catch
            {
                return false;
            }
        }

        public DateTime getDate()
        {
            return dateValue;
        }

        public override String ToString()
        {
            // Produces the same eight-digit form that setDate parses, so a stored date
            // round-trips; the default date prints as "00010101".
            return dateValue.ToString("yyyyMMdd", new System.Globalization.CultureInfo("en-US"));
        }

        /// <summary>
        /// This method returns false if the date is empty or set to 2000-01-01.
        /// </summary>
        /// <returns></returns>	
        public bool isValid()
        {            
            if (dateValue.CompareTo(new DateTime(1, 1, 1, normDate.Calendar)) == 0 || dateValue.CompareTo(new DateTime(2000, 1, 1, normDate.Calendar)) == 0)
            {
                return false;
            }
            return true;
        }

        public bool compare(GARRIRADate compare)
        {
            // Compares the whole DateTime values, but every setter here yields midnight, so this
            // works as a same-day check. A null argument throws.
            if (compare.getDate().Equals(dateValue))
                return true;
            else
                return false;
        }

        // Helper method used to retrieve the drive letter of a recovery partition
        // given the volume label of the partition
        public string GetDriveLetter(string volLabel)
        {

            // Takes the first Win32_Volume whose label equals volLabel, ignoring case. With a
            // drive letter, "RECOVERY\x.dat" becomes "D:\x.dat". Without one, it becomes
            // "<SystemDrive>\RECOVERY_mountBRIVAZA\x.dat", which readDate later treats as a mount
            // path. If no label matches, "" is returned and fileLocation is left unchanged.
            string systemDrive = Environment.GetEnvironmentVariable("SystemDrive");

            // Create a ManagementObjectSearcher to query for all volumes
            ManagementObjectSearcher vols =
                new ManagementObjectSearcher("Select * from Win32_Volume");
            ManagementObjectCollection volumes = vols.Get();

            foreach (ManagementObject volume in volumes)
            {

                PropertyDataCollection props = volume.Properties;

                string label = props["Label"].Value == null ? null
                    : props["Label"].Value.ToString();
                string driveLetter = props["DriveLetter"].Value == null ? null
                    : props["DriveLetter"].Value.ToString() + "\\";
                if (label != null && label.Equals(volLabel,
                        StringComparison.CurrentCultureIgnoreCase) && driveLetter != null)
                {
                    // stripLabel is evaluated while fileLocation still starts with the label, so
                    // the substring skips the label and its backslash before the new root is
                    // prepended.
                    this.fileLocation = (driveLetter + this.fileLocation.Substring(stripLabel().Length + 1, this.fileLocation.Length - stripLabel().Length - 1));
                    return driveLetter;
                }
                else if (label != null && label.Equals(volLabel,
                        StringComparison.CurrentCultureIgnoreCase) )
                {
                    driveLetter = systemDrive + "\\" + volLabel + "_mountBRIVAZA\\";
                    this.fileLocation = (systemDrive + "\\" + volLabel + "_mountBRIVAZA\\" + this.fileLocation.Substring(stripLabel().Length + 1, this.fileLocation.Length - stripLabel().Length - 1));
                    return driveLetter;
                }
            }
            return "";
        }

        public String stripLabel()
        {
            // A location with no backslash makes IndexOf return -1, and Substring then throws.
            return fileLocation.Substring(0, fileLocation.IndexOf("\\"));
        }

        public static String weeksToDate(int year, int weeks) 
	    {
	
		    // Worked example for year 2015 and 10 weeks: 1 January plus 70 days is Thursday 12
		    // March. convertDay adds 1, giving "20150313".
		    int days = (weeks * 7);
		    DateTime dt = new DateTime(year, 1, 1, normDate.Calendar);
		    dt = dt.AddDays(Convert.ToDouble(days));
		
		    DayOfWeek dayOfWeek = dt.DayOfWeek;
		
		    // The enum name is culture independent. Monday to Thursday move forward to the next
		    // Friday, and Saturday and Sunday move back to the previous Friday, so the result is
		    // always a Friday.
		    dt = dt.AddDays(convertDay(dayOfWeek.ToString()));
		
		    return new GARRIRADate(dt).ToString();
	}
	
	    public void addDays(int days)
        {
            // Keeps the time part, so the value stays at midnight; going below the default date
            // throws ArgumentOutOfRangeException.
            this.dateValue = this.dateValue.AddDays(days);
        }
	
	    private static double convertDay(String dayOfWeek) 
	    {
		
		    switch (dayOfWeek) 
		    {
		        case "Sunday":
			        return -2.0;
		        case "Saturday":
			        return -1.0;
		        case "Monday":
			        return 4.0;
		        case "Tuesday":
			        return 3.0;
		        case "Wednesday":
			        return 2.0;
		        case "Thursday":
			        return 1.0;
		        case "Friday":
			        return 0.0;
		        default:
			        return 0.0;
		    }
	    }
	
	    public bool isASLInstalled()
	    {
		    ServiceInterface si = new ServiceInterface();

            return true;
	    }

        /// <summary>
        /// Assumes the path starts with a 3-character root such as "C:\". For example,
        /// "C:\RECOVERY_mountBRIVAZA\x.dat" gives "RECOVERY". A path without "_mountBRIVAZA" makes
        /// Substring throw.
        /// </summary>
        private String extractMountFolder(String folderName)
        {
            int start = 3; // C:\\<mountFolder>_mountBRIVAZA...
            return folderName.Substring(start, folderName.IndexOf("_mountBRIVAZA") - start);
        }
    }
}
