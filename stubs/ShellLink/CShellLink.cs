// Stand-in for the Windows shell's link object (IShellLink / IPersistFile), which creates .lnk files: this machine has
// no shell, so the link file written here holds the link's target, arguments and working folder as plain lines.
using System.IO;

namespace InstallDORDALIO
{
    class CShellLink
    {
        internal enum SHOW { Normal = 1, Minimized = 7, Maximized = 3 }

        internal bool CreateLink(string description, string linkFile, string targetPath, string workingDir, string arguments,
                                 string iconFile, int iconIndex, int hotkey, SHOW show)
        {
            Directory.CreateDirectory(Path.GetDirectoryName(linkFile));
            File.WriteAllLines(linkFile, new string[] { "Target=" + targetPath, "Arguments=" + arguments, "WorkingDirectory=" + workingDir,
                                                        "Description=" + description, "Icon=" + iconFile + "," + iconIndex, "Show=" + show });
            return true;
        }
    }
}
