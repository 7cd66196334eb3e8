using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Xunit;

namespace SupportSuite.Tests
{
    /// <summary>BRIVAZA.exe on the sample machine (serial 5CD8123XQZ, product 4XJ71EA#ABD, a family with firmware
    /// access), with the firmware, service and entitlement stand-ins.</summary>
    public class WarrantyTests
    {
        const string Key = @"Software\MellaDor\HPActiveSupport\GARRIRA\Warranty", UserKey = @"Software\MellaDor\GARRIRA\Warranty";
        const string Exe = "/MellaDor/IXVEVO Support Framework/Warranty/BRIVAZA.exe";

        static Sandbox Machine(string records, string bornOnDate = "20130215")
        {
            Sandbox run = new Sandbox(true);
            File.WriteAllText(run.Root + "/records.txt", records);
            if (bornOnDate != null)
                File.WriteAllText(run.Root + "/firmware.txt", "Diags.Warranty=" + bornOnDate + "\n");
            run.Environment["IXVEVO_ES_RECORDS"] = run.Root + "/records.txt";
            run.Environment["IXVEVO_CASL_FILE"] = run.Root + "/firmware.txt";
            return run;
        }

        static string Folder(Sandbox run) { return run.Root + "/home/.local/share/MellaDor/IXVEVO Support Framework/Warranty/"; }

        // WSD, CED, WED, WSD_Source, HPEWS_Status under a warranty key.
        static void AssertValues(Sandbox run, string key, params string[] expected)
        {
            Assert.Equal(expected, new[] { "WSD", "CED", "WED", "WSD_Source", "HPEWS_Status" }.Select(n => run.GetValue(key, n)));
        }

        // One attribute of each warLog.xml entry.
        static string[] Log(Sandbox run, string name)
        {
            return XDocument.Load(Folder(run) + "warLog.xml").Root.Elements("War").SelectMany(w => w.Elements("attribute"))
                .Where(a => (string)a.Attribute("name") == name).Select(a => (string)a.Attribute("value")).ToArray();
        }

        [Fact]
        public void OptedInUnitInWarrantyIsQueriedOnceADayWithTheChosenUser()
        {
            using (Sandbox run = Machine("5CD8123XQZ 4XJ71EA#ABD 2013-03-01 2099-02-28 2099-06-30"))
            {
                run.SetValue(UserKey, "OptinOnce", "1", hive: "CurrentUser");
                run.Run(Exe, "/u HPWC");
                Assert.Equal("0", run.GetValue(UserKey, "OptinOnce", "CurrentUser"));
                Assert.Matches(@"5CD8123XQZ 4XJ71EA#ABD \w* HPWC", File.ReadAllText(run.AppPath + "Logs/BRIVAZA.log"));
                AssertValues(run, Key, "20130301", "20990630", "20990228", "3", "1");
                Assert.Equal("20130215", run.GetValue(Key, "Born_On_Date"));
                Assert.Contains("<OverallWarrantyStartDate>2013-03-01<", File.ReadAllText(Folder(run) + "Entitlement.xml"));

                // Later the same day the saved reply is read back: the service (now gone) is not asked again.
                File.Delete(run.Root + "/records.txt");
                run.SetValue(UserKey, "Optin", "1", hive: "CurrentUser");
                run.Run(Exe);
                AssertValues(run, Key, "20130301", "20990630", "20990228", "3", "1");
                Assert.Equal(new[] { "3", "4" }, Log(run, "LastCheck"));
                Assert.Equal(new[] { "1", "1" }, Log(run, "WarrantyStatus"));

                // With the saved reply gone there is nothing to read back: the dates it gave stay.
                File.Delete(Folder(run) + "Entitlement.xml");
                run.Run(Exe);
                AssertValues(run, Key, "20130301", "20990630", "20990228", "3", "1");
            }
        }

        [Fact]
        public void AUnitWhoseFamilyIsShorterThanElevenCharactersIsStillQueried()
        {
            using (Sandbox run = Machine("5CD8123XQZ 4XJ71EA#ABD 2013-03-01 2099-02-28 2099-06-30"))
            {
                string machine = run.Root + "/short.xml";
                File.WriteAllText(machine, File.ReadAllText(Path.Combine(Sandbox.RepoRoot, "stubs/System.Management/machine.xml"))
                    .Replace("103C_5336AN MellaDor Notebook 450", "103C_5336"));
                run.Environment["IXVEVO_WMI_MACHINE"] = machine;
                run.SetValue(UserKey, "Optin", "1", hive: "CurrentUser");
                run.Run(Exe);
                AssertValues(run, Key, "20130301", "20990630", "20990228", "3", "1");
                // Not a family with firmware access: the firmware's date is left alone.
                Assert.Equal("Diags.Warranty=20130215", File.ReadAllText(run.Root + "/firmware.txt").Trim());
            }
        }

        [Fact]
        public void ForcedAndBatchTestsOfAnExpiredAndAnUnknownUnitUseTheirOwnKeys()
        {
            using (Sandbox run = Machine("5CD2051ABC 1AB23UA#ABA 2012-03-01 2015-02-28"))
            {
                run.SetValue(UserKey, "Optin", "1", hive: "CurrentUser");
                run.Run(Exe, "/s 5CD2051ABC:1AB23UA#ABA");
                AssertValues(run, Key + @"\5CD2051ABC", "20120301", "20150228", "20150228", "3", "1");
                Assert.True(File.Exists(Folder(run) + "5CD2051ABC.xml"));

                // The batch's unknown unit after a known one: its log entry gets no end date of the unit before.
                File.WriteAllText(run.Temp + "/sn.txt", "5CD2051ABC 1AB23UA#ABA\n5CD3101XYZ 9ZZ99AA#ABA\n");
                run.Run(Exe, "/f " + run.Temp + "/sn.txt");
                AssertValues(run, Key + @"\5CD3101XYZ", "20130215", "", "", "0", "0");
                Assert.Contains("5CD3101XYZ", File.ReadAllText(Folder(run) + "EntitlementErr.xml"));
                Assert.Equal(new[] { "0", "0", "2" }, Log(run, "WarrantyStatus"));
                Assert.Equal(new[] { "20150228", "20150228", "" }, Log(run, "WarrantyEndDate"));
                Assert.Null(run.GetValue(Key, "WSD"));
            }
        }

        [Fact]
        public void InitialiseSetsTheBornOnDateAUnitWithoutConsentKeepsItAndResetNeedsTheResetFile()
        {
            using (Sandbox run = Machine("5CD8123XQZ 4XJ71EA#ABD 2013-03-01 2099-02-28", bornOnDate: null))
            {
                string today = DateTime.Now.ToString("yyyyMMdd");
                run.Run(Exe, "/i");
                Assert.Equal("Diags.Warranty=" + today, File.ReadAllText(run.Root + "/firmware.txt").Trim());
                Assert.Equal(today, run.GetValue(Key, "Born_On_Date"));

                run.Run(Exe);
                AssertValues(run, Key, today, "", "", "", "");
                Assert.False(File.Exists(Folder(run) + "Entitlement.xml"));
                Assert.Equal(new[] { "4", "4" }, Log(run, "LastCheck"));
                Assert.Equal(new[] { "2", "2" }, Log(run, "WarrantyStatus"));

                // C:\warrantyResetTest.txt is C:/warrantyResetTest.txt in the run folder here.
                Directory.CreateDirectory(run.Root + "/C:");
                File.WriteAllText(run.Root + "/C:/warrantyResetTest.txt", "not the reset file");
                run.Run(Exe, "/r");
                Assert.Equal(today, run.GetValue(Key, "WSD"));
                Assert.Equal("Diags.Warranty=" + today, File.ReadAllText(run.Root + "/firmware.txt").Trim());
                Assert.Equal(2, Log(run, "LastCheck").Length);
            }
        }
    }
}
