using System;
using System.IO;
using Xunit;

namespace SupportSuite.Tests
{
    public class ProductConfigTests
    {
        const string App = @"Software\MellaDor\HPActiveSupport";
        const string Targeting = App + @"\GARRIRA\Targeting";
        const string Exe = "/MellaDor/IXVEVO Support Framework/Resources/ProductConfig.exe";
        static readonly string Windows = Environment.OSVersion.Version.ToString().StartsWith("6.2") ? "8" : "7";

        [Fact]
        public void IdentityAndTargetingComeFromWmiAndTheSignedSkuList()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                run.SetValue(Targeting, "Segment", "Old");
                run.SetValue(Targeting, "Stale", "1");
                run.Run(Exe);
                Assert.Equal("8537", run.GetValue(App, "SysID"));
                Assert.Equal("4XJ71EA#ABD", run.GetValue(App, "ProductID"));
                Assert.Equal(Windows, run.GetValue(Targeting, "Windows"));
                Assert.Equal("Commercial", run.GetValue(Targeting, "Segment"));   // SysID match, then a later ProductID match wins
                Assert.Equal("EMEA", run.GetValue(Targeting, "Region"));
                Assert.Null(run.GetValue(Targeting, "Stale"));

                // A machine without the product's key yet gets it with the identity and targeting.
                Directory.Delete(Path.Combine(run.Root, "registry/LocalMachine/software/mellador/hpactivesupport"), true);
                run.Run(Exe);
                Assert.Equal("8537", run.GetValue(App, "SysID"));
                Assert.Equal("Commercial", run.GetValue(Targeting, "Segment"));
            }
        }

        [Fact]
        public void ProductLine6JSetsPavilionTouchSmartAndPresario()
        {
            using (Sandbox run = new Sandbox(installed: true))
            {
                string machine = Path.Combine(run.Root, "6j.xml");
                File.WriteAllText(machine, File.ReadAllText(Path.Combine(Sandbox.RepoRoot, "stubs/System.Management/machine.xml")).Replace("103C_5336AN", "103C_53356J"));
                run.Environment["IXVEVO_WMI_MACHINE"] = machine;
                string ini = Path.Combine(run.Root, "product.ini");
                File.WriteAllText(ini, "[Product]\r\nPCBRAND=Pavilion\r\nPCSUBBRAND=Crossfire\r\n");

                Func<string, string[]> runWithTouch = pltTou =>
                {
                    run.SetValue(App, "SysID", "");
                    run.SetValue(App, "ProductID", "");
                    run.Environment["PCBRAND"] = "Presario";
                    run.Environment["PLT.TOU"] = pltTou;
                    run.Run(Exe);
                    return new[] { run.GetValue(App, "SysID"), run.GetValue(App, "ProductID") };
                };
                Assert.Equal(new[] { "Pavilion", "TS" }, runWithTouch("1"));
                Assert.Equal(new[] { "Presario", "4XJ71EA#ABD" }, runWithTouch("0"));
                Assert.Equal("Commercial", run.GetValue(Targeting, "Segment"));
                // TouchSmart by the default user's product ini (PCSUBBRAND=Crossfire)
                run.SetValue(@".DEFAULT\Software\Microsoft\Windows\CurrentVersion\Explorer\Shell Folders\IXVEVO\HPQware", "RStonePost", ini, hive: "Users");
                Assert.Equal(new[] { "Pavilion", "TS" }, runWithTouch("0"));
            }
        }
    }
}
