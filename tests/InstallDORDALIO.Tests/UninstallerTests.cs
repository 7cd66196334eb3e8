using System.IO;
using Xunit;

namespace SupportSuite.Tests
{
    public class UninstallerTests
    {
        const string App = @"Software\MellaDor\HPActiveSupport";

        static string UninstallLog(Sandbox run)
        {
            return File.ReadAllText(Directory.GetFiles(run.Temp, "DORDALIO_Uninstall_*.txt")[0]);
        }

        [Fact]
        public void ServicesModeHidesTheTrayStopsServicesAndWritesTempBat()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                run.SetValue(App, "Version", "7.0.0.0");
                Assert.Equal(0, run.Run("setup/UninstallDORDALIO.exe", "/Services", windowed: true).ExitCode);
                string log = run.StandInLog;
                Assert.Contains("GARRIRA.exe /hidetaskbar", log);
                Assert.Contains("net.exe stop IXVEVO Health Check Service", log);
                Assert.Contains("sc.exe delete IXVEVO Support Assistant Service", log);
                Assert.Contains(@"regsvr32.exe /u /s " + run.Root + @"/Windows\Help\OEM\scripts\checkmui.dll", log);
                Assert.Contains(@"Resources\HPHelpUpdater.exe", File.ReadAllText(run.Temp + "/temp.bat"));
                Assert.True(run.KeyExists(App));
            }
        }

        [Fact]
        public void UpgradeModeKeepsSettingsAndSilentReturnsAtOnce()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                File.WriteAllText(run.Temp + "/upgrade.txt", "upgrade KeepSystemTray");
                run.SetValue(App, "SysID", "SYS-1");

                string before = run.StandInLog;
                Assert.Equal(0, run.Run("setup/UninstallDORDALIO.exe", "/silent", windowed: true).ExitCode);
                Assert.Equal(before, run.StandInLog);

                Assert.Equal(0, run.Run("setup/UninstallDORDALIO.exe", "", windowed: true).ExitCode);
                Assert.Contains("msiexec.exe /x {21E62565-8639-457C-B64C-A3FF0A8B4D80}", run.StandInLog);
                Assert.DoesNotContain("GARRIRATaskbar.dll", run.StandInLog);
                Assert.Equal("SYS-1", run.GetValue(App, "SysID"));
                Assert.False(run.KeyExists(App + @"\HPHC"));
                Assert.True(run.KeyExists(@"Software\MellaDor\CPSS"));
                Assert.True(Directory.Exists("/MellaDor/IXVEVO Support Framework"));
            }
        }

        [Fact]
        public void FullRemovalDeletesTheProductForTheMachineAndEveryUser()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                run.SetValue(@"S-1-5-21-1\Software\MellaDor\GARRIRA", "Country", "DE", hive: "Users");
                run.SetValue(@"S-1-5-21-1\Software\MellaDor\GARRIRA\Warranty", "WED", "20990101", hive: "Users");
                run.SetValue(@"HPHDDCheck\shell\open\command", "", "x", hive: "ClassesRoot");
                run.SetValue(@"Software\MellaDor\IXVEVO Software Update", "NDays", "1", "int");
                // The MSI runs temp.bat (written by /Services) first, which copies the help updater to temp.
                File.Copy("/MellaDor/IXVEVO Support Framework/Resources/HPHelpUpdater.exe", run.Temp + "/HPHelpUpdater.exe");
                string user = run.Root + "/LocalAppData/MellaDor/IXVEVO Support Framework/";
                Directory.CreateDirectory(user + "Reg");
                Directory.CreateDirectory(user + "Resources");
                Directory.CreateDirectory(run.Root + "/Windows/Help/OEM/OldVendor");
                run.SetValue(@"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM\OldVendor", "X", "1");

                Assert.Equal(0, run.Run("setup/UninstallDORDALIO.exe", "", windowed: true).ExitCode);

                string log = run.StandInLog;
                Assert.Contains("msiexec.exe /x {669D4A35-146B-4314-89F1-1AC3D7B88367}", log);
                Assert.Contains(@"schtasks.exe /Delete /TN \MellaDor\IXVEVO Support Assistant\Update Check /F", log);
                Assert.Contains("HPHelpUpdater.exe HPTCE", log);
                Assert.Contains(@"regsvr32.exe /u /s \MellaDor\IXVEVO Support Framework\Resources\GARRIRAMessenger\GARRIRATaskbar.dll", log);
                Assert.False(run.KeyExists(App));
                Assert.False(run.KeyExists(@"Software\MellaDor\CPSS"));
                Assert.False(run.KeyExists("HPHDDCheck", "ClassesRoot"));
                Assert.Null(run.GetValue(@"S-1-5-21-1\Software\MellaDor\GARRIRA", "Country", "Users"));
                Assert.Equal("20990101", run.GetValue(@"S-1-5-21-1\Software\MellaDor\GARRIRA\Warranty", "WED", "Users"));
                Assert.Equal("7", run.GetValue(@"Software\MellaDor\IXVEVO Software Update", "NDays"));
                Assert.False(Directory.Exists("/MellaDor/IXVEVO Support Framework"));
                Assert.False(Directory.Exists(user + "Reg") || Directory.Exists(user + "Resources"));
                Assert.True(Directory.Exists(run.Root + "/Windows/Help/OEM/scripts"));
                Assert.False(Directory.Exists(run.Root + "/Windows/Help/OEM/OldVendor"));
                Assert.False(run.KeyExists(@"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM\OldVendor"));
                Assert.Contains("ExitCode=0", UninstallLog(run));
            }
        }

        [Fact]
        public void FullRemovalWithoutTheHelpFolderStillRemovesTheHelpPageKeys()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                const string home = @"Software\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\\mshelp://help/?id=home";
                run.SetValue(home, "RedirectUrl", "mshelp://OEM/?id=home");
                File.Copy("/MellaDor/IXVEVO Support Framework/Resources/HPHelpUpdater.exe", run.Temp + "/HPHelpUpdater.exe");
                Directory.Delete(run.Root + "/Windows/Help", true);

                Assert.Equal(0, run.Run("setup/UninstallDORDALIO.exe", "", windowed: true).ExitCode);

                Assert.False(run.KeyExists(home));
                Assert.Contains("HPHelpUpdater.exe HPTCE", run.StandInLog);
            }
        }
    }
}
