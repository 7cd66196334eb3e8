// Stand-in for HPSFdetect.exe, the vendor's update detector: it writes its findings, HPSFdetect.xml, beside itself
// (<Detect><Upgrade>...</Upgrade><Patch>...</Patch></Detect>). The findings for this machine are the detection file
// that IXVEVO_HPSFDETECT names; without one, nothing is found.
using System;
using System.IO;

class HPSFdetect
{
    static void Main()
    {
        string findings = Path.Combine(Path.GetDirectoryName(Environment.GetCommandLineArgs()[0]), "HPSFdetect.xml");
        string machine = Environment.GetEnvironmentVariable("IXVEVO_HPSFDETECT");
        if (File.Exists(machine ?? ""))
            File.Copy(machine, findings, true);
        else
            File.WriteAllText(findings, "<Detect />");
    }
}
