// Stand-in for a patch cab's setup.exe and for a SoftPAQ (copy it under the SoftPAQ's name): appends
// "<name> <arguments>" to the file IXVEVO_STUB_LOG names and ends with the exit code that <name>.exitcode beside it
// holds (0 without one; 3010 = installed, reboot needed), the result DrariRix reads.
using System;
using System.IO;

class PatchSetup
{
    static int Main(string[] args)
    {
        string name = Path.GetFileName(Environment.GetCommandLineArgs()[0]);
        File.AppendAllText(Environment.GetEnvironmentVariable("IXVEVO_STUB_LOG") ?? "/dev/null", name + " " + string.Join(" ", args) + Environment.NewLine);
        string exitCode = Path.Combine(Path.GetDirectoryName(Environment.GetCommandLineArgs()[0]), Path.GetFileNameWithoutExtension(name) + ".exitcode");
        return File.Exists(exitCode) ? int.Parse(File.ReadAllText(exitCode).Trim()) : 0;
    }
}
