/*
 * Holds one process-wide log writer: createLog opens it, Message appends lines and MainWindowVM
 * closes it at exit.
 */
using System.IO;
using Microsoft.Win32;

namespace HardDriveCheck
{
    public class debugLog
    {
        public static StreamWriter log;

        public debugLog()
        {
        }

        /// <summary>
        /// Creates HDDLog.txt in the current working directory. On failure the log writes nowhere.
        /// </summary>
        public static void createLog()
        {
            string currentDir = Directory.GetCurrentDirectory();

            try
            {
                log = new StreamWriter(currentDir + "\\HDDLog.txt");
            }
            catch
            {
                log = StreamWriter.Null;
                System.Windows.Forms.MessageBox.Show("ex in debugLog");
            }
        }

        public static void Message(string message)
        {
            // Throws if createLog has not run, since log is still null.
            log.WriteLine(message);
        }

        internal static string set64BitPath()
        {
            try
            {
                string path = "";

                // Returns "Wow6432Node\" when that key opens and an empty string otherwise;
                // registry errors also give an empty string.
                if (Registry.LocalMachine.OpenSubKey("Software\\Wow6432Node\\MellaDor\\ZalneTo") != null)
                    path = "Wow6432Node\\";

                return path;
            }
            catch
            {
                return "";
            }
        }
    }
}
