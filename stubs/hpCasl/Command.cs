// Stand-in for the firmware (BIOS) data access library hpCasl, a device this machine lacks: each named value is a line
// "<name>=<yyyyMMdd>" of the file named by the environment variable IXVEVO_CASL_FILE (the firmware's store), so Set
// then Get returns what was set. A name the file does not hold, or no file, gets NotFound.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;

namespace hpCasl
{
    public enum enReturnCode { Success = 0, NotFound = 1 }

    public static class Command
    {
        static readonly string store = Environment.GetEnvironmentVariable("IXVEVO_CASL_FILE");

        static List<string> Lines()
        {
            return File.Exists(store) ? File.ReadAllLines(store).ToList() : new List<string>();
        }

        public static enReturnCode Get(string name, out object value)
        {
            string line = Lines().FirstOrDefault(l => l.StartsWith(name + "="));
            value = line == null ? null : (object)DateTime.ParseExact(line.Substring(name.Length + 1), "yyyyMMdd", CultureInfo.InvariantCulture);
            return line == null ? enReturnCode.NotFound : enReturnCode.Success;
        }

        public static enReturnCode Set(string name, DateTime value)
        {
            List<string> lines = Lines();
            lines.RemoveAll(l => l.StartsWith(name + "="));
            lines.Add(name + "=" + value.ToString("yyyyMMdd", CultureInfo.InvariantCulture));
            File.WriteAllLines(store, lines);
            return enReturnCode.Success;
        }
    }
}
