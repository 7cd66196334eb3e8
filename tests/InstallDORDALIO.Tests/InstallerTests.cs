using System.IO;
using Xunit;

namespace SupportSuite.Tests
{
    public class InstallerTests
    {
        const string App = @"Software\MellaDor\HPActiveSupport";

        static Sandbox.Result Install(Sandbox run, string args, bool answerDialogs = false)
        {
            return run.Run("setup/InstallDORDALIO.exe", args + " /l" + run.Root + "/install.log", windowed: true, answerDialogs: answerDialogs);
        }

        // The gate runs before /l is read, so a refused install logs into the temp folder.
        static string InstallLog(Sandbox run)
        {
            string[] tempLogs = Directory.GetFiles(run.Temp, "DORDALIO_Install_*.txt");
            return File.ReadAllText(tempLogs.Length > 0 ? tempLogs[0] : run.Root + "/install.log");
        }

        [Fact]
        public void FreshInstallOnADesktopRunsTheMsiAndWritesTheMachineSettings()
        {
            using (Sandbox run = new Sandbox())
            {
                string desktop = run.Root + "/desktop.xml";
                File.WriteAllText(desktop, File.ReadAllText(Path.Combine(Sandbox.RepoRoot, "stubs/System.Management/machine.xml")).Replace("<item>10</item>", "<item>3</item>"));
                run.Environment["IXVEVO_WMI_MACHINE"] = desktop;
                // Stand-alone resources' uninstall strings: a bare text, a quoted path alone, a quoted path with arguments.
                string uninstallDir = run.AppPath + "Resources/Install/";
                Directory.CreateDirectory(uninstallDir);
                File.WriteAllText(uninstallDir + "a.txt", "no quotes");
                File.WriteAllText(uninstallDir + "b.txt", "\"" + run.Root + "/bin/uninstall-b\"");
                File.WriteAllText(uninstallDir + "c.txt", "\"" + run.Root + "/bin/uninstall-c\" /x  \"two\"");
                Shell("ln", "-s " + Sandbox.RepoRoot + "/stubs/programs/stand-in.sh " + run.Root + "/bin/uninstall-b");
                Shell("ln", "-s " + Sandbox.RepoRoot + "/stubs/programs/stand-in.sh " + run.Root + "/bin/uninstall-c");
                Assert.Equal("0", Install(run, "", answerDialogs: true).Output);
                Assert.Contains("uninstall-b \n", run.StandInLog);
                Assert.Contains("uninstall-c /x two\n", run.StandInLog);
                Assert.DoesNotContain("An Error occured: Index", InstallLog(run));
                Assert.Equal("1", run.GetValue(@"Software\Microsoft\Internet Explorer\ProtocolExecute\HPHDDCheck", "WarnOnOpen"));
                Assert.Equal("2", run.GetValue(@"Software\Microsoft\Internet Explorer\Low Rights\ElevationPolicy\4DDD5300-D063-473A-9D82-96B009619DA5", "Policy"));
                Assert.Equal("Desktop", run.GetValue(App, "ProductType"));
                Assert.Equal("8.0.0.0", run.GetValue(App, "Version"));
                Assert.Equal(@"\MellaDor\IXVEVO Support Framework\", run.GetValue(App, "Path"));
                Assert.Equal("103C_5336AN", run.GetValue(App, "ProductLine"));
                Assert.Equal("8537", run.GetValue(App, "SysID"));
                Assert.Equal("4XJ71EA#ABD", run.GetValue(App, "ProductID"));
                Assert.Contains("GARRIRA_Utils.exe /SetFirstBootTask True", run.StandInLog);
                Assert.Contains("IXVEVO ActiveCheck Local Mode.msi /qn", run.StandInLog);
                Assert.Contains("install.cmd", run.StandInLog);
                Assert.Equal("en-US", run.GetValue(App + @"\HPHC", "Lang"));
                Assert.Equal("aclm.vendor.example", run.GetValue(@"Software\MellaDor\CPSS", "ServerName"));
                Assert.False(string.IsNullOrEmpty(run.GetValue(@"Software\MellaDor\System Properties", "UUID")));
                Assert.Equal(@"""\MellaDor\IXVEVO Support Framework\Resources\HPHDDCheck\HPHDDCheck.exe"" ""%1""",
                             run.GetValue(@"HPHDDCheck\shell\open\command", "", "ClassesRoot"));
                Assert.Contains("msiinstaller.exe /Verbose", run.StandInLog);
                Assert.Contains("Resource.exe /l", run.StandInLog);
                Assert.Contains(@"regsvr32.exe /s \MellaDor\IXVEVO Support Framework\Resources\GARRIRAMessenger\GARRIRATaskbar.dll", run.StandInLog);
                Assert.Contains("GARRIRA.exe /ShowTaskbar", run.StandInLog);
                Assert.True(File.Exists("/MellaDor/IXVEVO Health Check/tools/UninstallDORDALIO.exe"));
                Assert.True(File.Exists("/MellaDor/IXVEVO Health Check/tools/asl.txt"));
                Assert.True(File.Exists(run.Root + "/ProgramData/MellaDor/IXVEVO Support Framework/Resources/GARRIRAMessenger/GARRIRAMsgrStatus.xml"));
                Assert.Contains("Installation has completed.", InstallLog(run));
            }
        }

        [Fact]
        public void SilentUpgradeRemovesTheOldVersionAndKeepsItsSettings()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                run.SetValue(App, "Version", "5.0.0.0");
                run.SetValue(App, "ProductID", "PID-42");
                run.SetValue(App + @"\HPHC", "Frequency", "Weekly");
                run.SetValue(App + @"\HPHC", "Install", "Yes");
                run.SetValue(App + @"\GARRIRA\Tune-up", "RunDay", "Friday");

                Sandbox.Result r = Install(run, "/s");

                Assert.Equal("0", r.Output);
                Assert.Contains("Upgrading version: 5.0.0.0", InstallLog(run));
                Assert.Equal("8.0.0.0", run.GetValue(App, "Version"));
                Assert.True(File.Exists("/MellaDor/IXVEVO Support Framework/Resources/ProductConfig.exe"));
                Assert.Contains("upgrade.txt exists", File.ReadAllText(Directory.GetFiles(run.Temp, "DORDALIO_Uninstall_*.txt")[0]));
                Assert.False(File.Exists(run.Temp + "/upgrade.txt"));
                Assert.Contains("msiexec.exe /x {21E62565-8639-457C-B64C-A3FF0A8B4D80}", run.StandInLog);
                Assert.Equal("PID-42", run.GetValue(App, "ProductID"));
                Assert.Equal("Weekly", run.GetValue(App + @"\HPHC", "Frequency"));
                Assert.Equal("Yes", run.GetValue(App + @"\HPHC", "Install"));
                Assert.Equal("Friday", run.GetValue(App + @"\GARRIRA\Tune-up", "RunDay"));
            }
        }

        [Fact]
        public void AFailedStepAfterTheMsiFailsTheInstall()
        {
            using (Sandbox run = new Sandbox())
            {
                string package = run.Root + "/setup/IXVEVO Support Assistant.msi";
                File.WriteAllText(package, System.Text.RegularExpressions.Regex.Replace(File.ReadAllText(package), @"<Key Path=""[^""]*\\HPHC"">.*?</Key>", "", System.Text.RegularExpressions.RegexOptions.Singleline));
                Sandbox.Result r = Install(run, "/s");
                Assert.Equal(1603 & 0xFF, r.ExitCode);
                Assert.Contains("An error occured before the installation was completed", InstallLog(run));
            }
        }

        static void Shell(string file, string args)
        {
            System.Diagnostics.Process.Start(file, args).WaitForExit();
        }

        [Theory]
        [InlineData("os", "Install_OS")]
        [InlineData("admin", "Install_Admin")]
        [InlineData("framework", "Install_Framework")]
        [InlineData("manufacturer", "Install_NotSupported")]
        [InlineData("productline", "Install_NotSupported")]
        [InlineData("downgrade", "Install_Version")]
        public void RefusesWhatMayNotBeInstalled(string reason, string message)
        {
            using (Sandbox run = new Sandbox())
            {
                if (reason == "os") run.SetValue(App, "TestInstall", "0");
                if (reason == "admin") Directory.Delete(run.Root + "/Windows/Help/OEM", true);
                if (reason == "framework") Directory.Delete(run.Root + @"/registry/LocalMachine/software/microsoft/net framework setup", true);
                if (reason == "manufacturer")
                    File.WriteAllText(run.Root + "/setup/InstallFilters.xml", "<InstallFilters><Manufacturer><Name>Other Maker</Name></Manufacturer></InstallFilters>");
                if (reason == "productline")
                    File.WriteAllText(run.Root + "/setup/InstallFilters.xml", "<InstallFilters><ProductLine><Name>103C_5335KV</Name></ProductLine></InstallFilters>");
                if (reason == "downgrade") run.SetValue(App, "Version", "9.0.0.0");

                Sandbox.Result r = Install(run, "", answerDialogs: true);

                Assert.Equal(1602 & 0xFF, r.ExitCode);
                Assert.Contains("Error: " + Translation(message), InstallLog(run));
                Assert.Contains("Return Code: 1602", InstallLog(run));
                Assert.DoesNotContain("msiinstaller.exe", run.StandInLog);
            }
        }

        [Fact]
        public void SilentDowngradeIsRefusedWithoutAMessage()
        {
            using (Sandbox run = new Sandbox())
            {
                run.SetValue(App, "Version", "9.0.0.0");
                Sandbox.Result r = Install(run, "/s");
                Assert.Equal(1602 & 0xFF, r.ExitCode);
                Assert.DoesNotContain("Error:", InstallLog(run));
                Assert.Null(run.GetValue(App, "ProductLine"));
            }
        }

        [Fact]
        public void RefusesWhileTheAppIsRunning()
        {
            using (Sandbox run = new Sandbox())
            {
                Sandbox.Result r;
                File.Copy("/bin/sleep", run.Root + "/GARRIRA", true);
                File.Copy("/bin/sleep", run.Root + "/GARRIRA_Tasks", true);
                using (System.Diagnostics.Process app = System.Diagnostics.Process.Start(run.Root + "/GARRIRA", "120"))
                using (System.Diagnostics.Process tasks = System.Diagnostics.Process.Start(run.Root + "/GARRIRA_Tasks", "120"))
                {
                    r = Install(run, "", answerDialogs: true);
                    app.Kill();
                    tasks.Kill();
                }
                Assert.Equal(1602 & 0xFF, r.ExitCode);
                Assert.Contains("IXVEVO Support Assistant is currently open", InstallLog(run));
            }
        }

        static string Translation(string key)
        {
            System.Xml.XmlDocument doc = new System.Xml.XmlDocument();
            doc.Load(Path.Combine(Sandbox.RepoRoot, "003_InstallDORDALIO/src/InstallDORDALIO/Installer_Localize.xml"));
            return doc.DocumentElement.SelectSingleNode("en-US/" + key).InnerText;
        }
    }
}
