/*
 * Reads a single setting from a text file by matching line prefixes, not by parsing ini sections.
 */
using System;
using System.IO;

namespace InstallDORDALIO
{
    public class iniReader
    {
        private const int MAX_ENTRY = 32768;
        private string m_Filename;

        public iniReader(string file)
        {
            Filename = file;
        }

        public string Filename
        {
            get { return m_Filename; }
            set { m_Filename = value; }
        }

        /// <summary>
        /// Returns the rest of the last line that starts with the given text, matched
        /// case-sensitively. Returns "259" when the file is absent, no line matches, or reading
        /// fails, because the empty catch swallows errors.
        /// </summary>
        internal string getResult(string section)
        {
            string result = "259";
            try
            {
                if (File.Exists(Filename))
                {
                    using (StreamReader sr = new StreamReader(Filename))
                    {
                        string line;
                        while ((line = sr.ReadLine()) != null)
                        {
                            if (line.StartsWith(section))
                            {
                                // The last matching line wins. Only the section prefix is removed
                                // from that line.
                                result = line.Substring(section.Length);
                            }
                        }
                    }
                }
            }
            catch
            {

            }
            return result;
        }
    }
}
