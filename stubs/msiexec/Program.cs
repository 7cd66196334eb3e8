// Stand-in for Windows Installer: msiexec.exe, and (copied as msiinstaller.exe) the product's MSI bootstrapper.
// A package here is an XML file (see "IXVEVO Support Assistant.msi") listing the registry values and folders the
// real MSI installs. Every call is logged to the file named by IXVEVO_STUB_LOG.
//   msiexec /i <package> [/qn] [/l*vx <log>]   installs the package
//   msiexec /x <ProductCode> [/qn]             removes what that product's package installed (1605 if unknown)
//   msiinstaller.exe <args> /Verbose<log>      caches "IXVEVO Support Assistant.msi" from its own folder and installs it
// A package's files are taken from the folders its Files elements name beside the package (beside the bootstrapper).
using System;
using System.IO;
using System.Linq;
using System.Xml;
using Microsoft.Win32;

static class Program
{
    static readonly bool is64 = (Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") ?? "").Contains("64");
    const string uninstallKey = @"Software\Microsoft\Windows\CurrentVersion\Uninstall\";

    static int Main(string[] args)
    {
        string self = Path.GetFileName(Environment.GetCommandLineArgs()[0]);
        string stubLog = Environment.GetEnvironmentVariable("IXVEVO_STUB_LOG");
        if (!string.IsNullOrEmpty(stubLog))
            File.AppendAllText(stubLog, self + " " + string.Join(" ", args) + Environment.NewLine);

        string log = null, package = null, removeCode = null;
        for (int i = 0; i < args.Length; i++)
        {
            string a = args[i];
            if (a.StartsWith("/Verbose", StringComparison.OrdinalIgnoreCase)) log = a.Substring(8);
            else if (a.StartsWith("/l", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) log = args[++i];
            else if (a.Equals("/i", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) package = args[++i];
            else if (a.Equals("/x", StringComparison.OrdinalIgnoreCase) && i + 1 < args.Length) removeCode = args[++i];
        }
        string payloadDir = Path.GetDirectoryName(Path.GetFullPath(package ?? typeof(Program).Assembly.Location));
        if (package == null && removeCode == null)
            package = CacheBundledPackage(Path.Combine(payloadDir, "IXVEVO Support Assistant.msi"));

        int rc;
        string text;
        try
        {
            rc = removeCode != null ? Remove(removeCode) : Install(package, payloadDir);
            text = (removeCode != null ? "Removal of " + removeCode : "Installation of " + package) + " ended with " + rc;
        }
        catch (Exception e)
        {
            rc = 1603;
            text = "Fatal error: " + e.Message;
        }
        if (!string.IsNullOrEmpty(log))
            File.AppendAllText(log, "=== Verbose logging started: " + self + " " + string.Join(" ", args) + Environment.NewLine + text + Environment.NewLine);
        return rc;
    }

    // The bootstrapper keeps its package in a cache folder named after the product code, the install source.
    static string CacheBundledPackage(string bundled)
    {
        string code = Load(bundled).DocumentElement.GetAttribute("ProductCode");
        string cache = Path.Combine(Environment.GetEnvironmentVariable("ProgramData"), code);
        Directory.CreateDirectory(cache);
        string cached = Path.Combine(cache, Path.GetFileName(bundled));
        File.Copy(bundled, cached, true);
        return cached;
    }

    // Mono's registry keeps the keys a process opened in memory and writes them back up to 3 s after a change: the
    // caller's last changes reach the disk before this installer changes the registry, as they would on Windows.
    static void WaitForCallersRegistry()
    {
        System.Threading.Thread.Sleep(3500);
    }

    static int Install(string package, string payloadDir)
    {
        XmlElement root = Load(package).DocumentElement;
        WaitForCallersRegistry();
        string sourceDir = Path.GetDirectoryName(Path.GetFullPath(package)) + "\\";
        foreach (XmlElement key in root.SelectNodes("Key"))
            using (RegistryKey rk = Registry.LocalMachine.CreateSubKey(Expand(key.GetAttribute("Path"))))
                foreach (XmlElement value in key.SelectNodes("Value"))
                    rk.SetValue(value.GetAttribute("Name"), Expand(value.InnerText));
        foreach (XmlElement folder in root.SelectNodes("Folder"))
            Directory.CreateDirectory(Expand(folder.GetAttribute("Path")));
        foreach (XmlElement files in root.SelectNodes("Files"))
        {
            string source = Path.Combine(payloadDir, files.GetAttribute("Source"));
            foreach (string file in Directory.GetFiles(source, "*", SearchOption.AllDirectories))
            {
                string target = Expand(files.GetAttribute("Target")) + "\\" + file.Substring(source.Length + 1);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(file, target, true);
            }
        }
        using (RegistryKey product = Registry.LocalMachine.CreateSubKey(uninstallKey + root.GetAttribute("ProductCode")))
        {
            product.SetValue("InstallSource", sourceDir);
            product.SetValue("LocalPackage", Path.GetFullPath(package));
            product.SetValue("DisplayVersion", root.GetAttribute("Version"));
        }
        return 0;
    }

    static int Remove(string productCode)
    {
        string package;
        using (RegistryKey product = Registry.LocalMachine.OpenSubKey(uninstallKey + productCode))
        {
            if (product == null)
                return 1605; // ERROR_UNKNOWN_PRODUCT
            package = (string)product.GetValue("LocalPackage");
        }
        WaitForCallersRegistry();
        if (File.Exists(package))
            foreach (XmlElement key in Load(package).DocumentElement.SelectNodes("Key"))
                using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(Expand(key.GetAttribute("Path")), true))
                    if (rk != null)
                        foreach (XmlElement value in key.SelectNodes("Value"))
                            rk.DeleteValue(value.GetAttribute("Name"), false);
        Registry.LocalMachine.DeleteSubKeyTree(uninstallKey + productCode, false);
        return 0;
    }

    static XmlDocument Load(string path)
    {
        XmlDocument doc = new XmlDocument();
        doc.Load(path);
        return doc;
    }

    // [W] is the 32-bit registry view's prefix and [ProgramFilesFolder] the 32-bit program folder, as on 64-bit Windows;
    // [CommonAppDataFolder] is ProgramData.
    static string Expand(string text)
    {
        return text.Replace("[W]", is64 ? @"Wow6432Node\" : "")
                   .Replace("[ProgramFilesFolder]", Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + (is64 ? " (x86)" : ""))
                   .Replace("[CommonAppDataFolder]", Environment.GetEnvironmentVariable("ProgramData"));
    }
}
