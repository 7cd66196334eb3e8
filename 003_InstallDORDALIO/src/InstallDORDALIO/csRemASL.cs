using System.Diagnostics;

namespace InstallDORDALIO
{
    /// <summary>
    /// Removes the legacy Active Support Library products (the same product codes the uninstaller removes).
    /// </summary>
    static class csRemASL
    {
        internal static void removeASL()
        {
            foreach (string productCode in new string[] { "{669D4A35-146B-4314-89F1-1AC3D7B88367}", "{254C37AA-6B72-4300-84F6-98A82419187E}", "{6F340107-F9AA-47C6-B54C-C3A19F11553F}" })
            {
                Process uninstallProc = Process.Start("msiexec", "/x " + productCode + " /qn");
                uninstallProc.WaitForExit();
                Program.sbInstall.AppendLine("Executing: /x " + productCode + " /qn");
                Program.sbInstall.AppendLine("Exit Code: " + uninstallProc.ExitCode.ToString());
            }
        }
    }
}
