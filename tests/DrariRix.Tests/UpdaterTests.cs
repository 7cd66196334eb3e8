using System;
using System.Diagnostics;
using System.IO;
using System.Net.Sockets;
using System.Threading;
using System.Xml.Linq;
using DrariRix.Models;
using Xunit;

namespace SupportSuite.Tests
{
    public class UpdaterTests
    {
        const string Updater7 = "/ProgramData/MellaDor/IXVEVO Support Framework/Resources/Updater7/";
        const string Files = "/server/hpapps/OnlineDiag/ActiveCheck/PL1/Resources/Updater7/";

        /// <summary>Runs one step of the updater's model and prints its result: the tests start this under Mono in a
        /// run's environment.</summary>
        static void Main(string[] args)
        {
            CommonFunctions cf = new CommonFunctions();
            switch (args[0])
            {
                case "versions":
                    Console.Write(string.Join(" ", cf.GetHPSFversionXML(cf.getServerAddress())));
                    break;
                case "cab":
                    Console.Write(cf.downloadVerifyExtractCabFile(args[1], cf.getServerAddress()));
                    break;
                case "selfupdate":
                    cf.CreateGeneralTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant", "DrariRix self updater.", "HPSFfix.exe", "/hpsffix", true);
                    cf.startTask("HPSFfix", "\\MellaDor\\IXVEVO Support Assistant");
                    break;
                case "detect":
                    Console.Write(string.Join("|", cf.BuildDetectionStringArray(args[1])));
                    break;
                case "status":
                    cf.CreateXMLStatusFileWithPendingGARRIRAUpdateMechanismUpdate();
                    cf.ModifyXMLFileNodeValue(GlobalDataClass.XMLfilePath, "/Status/Pending", "0");
                    cf.AddModifyXMLStatusFile("P1", "Patch one", "sp2", "patch", "fail", "3");
                    cf.AddModifyXMLStatusFile("P1", "Patch one", "sp2", "patch", "pass", "0");
                    break;
            }
        }

        static string Step(Sandbox run, string args)
        {
            return run.Run(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DrariRix.Tests.exe"), args).Output;
        }

        /// <summary>A run with its update server (127.0.0.1, a free port) serving the folder the updater's files are
        /// fetched from.</summary>
        static Server Serve(Sandbox run)
        {
            TcpListener probe = new TcpListener(System.Net.IPAddress.Loopback, 0);
            probe.Start();
            int port = ((System.Net.IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            Directory.CreateDirectory(run.Root + Files);
            Directory.CreateDirectory(run.Root + Updater7);
            run.SetValue(@"Software\MellaDor\CPSS", "ServerName", "127.0.0.1:" + port);
            run.SetValue(@"Software\MellaDor\HPActiveSupport", "ProductLine", "PL1");
            run.Environment["PROGRAMFILES"] = "/";
            Process server = Process.Start(new ProcessStartInfo("sh", "-c " + Sandbox.Quote("exec python3 -m http.server --bind 127.0.0.1 " + port + " --directory server >/dev/null 2>&1")) { WorkingDirectory = run.Root, UseShellExecute = false });
            for (int i = 0; i < 50; i++, Thread.Sleep(100))
                try { new TcpClient("127.0.0.1", port).Close(); break; } catch (SocketException) { }
            return new Server { Process = server };
        }

        class Server : IDisposable
        {
            public Process Process;
            public void Dispose() { Process.Kill(); Process.Dispose(); }
        }

        /// <summary>Puts the cab on the server: a zip of the detector's stand-in under the file's name, signed by the
        /// signer when one is given ("" = the company).</summary>
        static void Cab(Sandbox run, string cab, string file, string signer = null)
        {
            string folder = run.Root + Files;
            File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HPSFdetect.exe"), run.Root + "/" + file, true);
            File.Delete(folder + cab);
            Process.Start("sh", "-c " + Sandbox.Quote("cd " + Sandbox.Quote(run.Root) + " && zip -q " + Sandbox.Quote(folder + cab) + " " + file
                + (signer == null ? "" : " && bash " + Sandbox.Quote(Sandbox.RepoRoot + "/stubs/wintrust/sign.sh") + " " + Sandbox.Quote(folder + cab) + " " + Sandbox.Quote(signer)))).WaitForExit();
        }

        [Fact]
        public void VersionCheckFindsUpdatesAndTheDetectorUpdateBringsItUpToDate()
        {
            using (Sandbox run = new Sandbox(true))
            using (Serve(run))
            {
                string versions = run.Root + Files + "HPSFversion.xml";
                string comps = "<Comp><Name>HPSFdetect</Name><Ver>1.0.0.0</Ver></Comp><Comp><Name>ReportingEnabled</Name><Value>true</Value></Comp></GARRIRA>";
                File.WriteAllText(versions, "<GARRIRA><Comp><Name>DrariRix</Name><Ver>99.0.0.0</Ver></Comp>" + comps);
                Assert.Equal("True True True", Step(run, "versions"));

                // The detector's cab, signed by the company: downloaded, verified, moved and unpacked into Updater7.
                Cab(run, "HPSFdetectEXE.cab", "HPSFdetect.exe", "");
                Assert.Equal("0", Step(run, "cab HPSFdetectEXE.cab"));
                Assert.True(File.Exists(run.Root + Updater7 + "HPSFdetect.exe"));
                File.WriteAllText(versions, "<GARRIRA><Comp><Name>DrariRix</Name><Ver>1.0.0.0</Ver></Comp>" + comps);
                Assert.Equal("False False True", Step(run, "versions"));
            }
        }

        [Fact]
        public void SelfUpdateCabIsRefusedUnlessTheCompanySignedItAndItsTaskRunsFromTheSuiteFolder()
        {
            using (Sandbox run = new Sandbox(true))
            {
                using (Serve(run))
                {
                    Cab(run, "HPSFfixEXE.cab", "HPSFfix.exe");
                    Assert.Equal("1", Step(run, "cab HPSFfixEXE.cab"));
                    Cab(run, "HPSFfixEXE.cab", "HPSFfix.exe", "CN=Other Corp");
                    Assert.Equal("1", Step(run, "cab HPSFfixEXE.cab"));
                    // Another company's certificate whose name merely mentions the company.
                    Cab(run, "HPSFfixEXE.cab", "HPSFfix.exe", "CN=Velvito-Packard Reseller, O=Other Corp");
                    Assert.Equal("1", Step(run, "cab HPSFfixEXE.cab"));
                    Assert.False(File.Exists(run.Root + Updater7 + "HPSFfix.exe"));
                    Cab(run, "HPSFfixEXE.cab", "HPSFfix.exe", "");
                    Assert.Equal("0", Step(run, "cab HPSFfixEXE.cab"));
                    Assert.True(File.Exists(run.Root + Updater7 + "HPSFfix.exe"));
                }
                Step(run, "selfupdate");
                Assert.Contains(@"/tn \MellaDor\IXVEVO Support Assistant\HPSFfix /tr ""HPSFfix.exe"" /hpsffix", run.StandInLog);
                Assert.Contains(@"schtasks /run /TN \MellaDor\IXVEVO Support Assistant\HPSFfix", run.StandInLog);
            }
        }

        [Fact]
        public void DetectionListHasFiveFieldsPerObjectAndLeavesOutObjectsTriedFiveTimes()
        {
            using (Sandbox run = new Sandbox())
            {
                Directory.CreateDirectory(run.Root + Updater7);
                File.WriteAllText(run.Root + "/HPSFdetect.xml", "<Detect><Upgrade><GUID>U1</GUID><Name>Assistant</Name><SP>sp1</SP><URL>http://x/sp1.exe</URL><PayloadVersion>9.1.0.0</PayloadVersion></Upgrade>"
                    + "<Patch><GUID>P1</GUID><Name>Patch one</Name><SP>sp2</SP><File>p1.cab</File></Patch><Patch><GUID>P2</GUID><Name>Patch two</Name><SP>sp3</SP><File>p2.cab</File></Patch>"
                    + "<Patch><GUID>S1</GUID><Name>SoftPAQ</Name><SP>sp4</SP><File>ftp://x/sp4.exe</File></Patch></Detect>");
                File.WriteAllText(run.Root + Updater7 + "HPSFupdate.xml", "<Status><Pending>1</Pending><LastCheck /><UPDATE><GUID>P2</GUID><Status>fail</Status><Attempts>5</Attempts></UPDATE></Status>");
                Assert.Equal("U1|Assistant|sp1|http://x/sp1.exe|9.1.0.0|P1|Patch one|sp2|p1.cab||S1|SoftPAQ|sp4|ftp://x/sp4.exe|", Step(run, "detect " + run.Root + "/HPSFdetect.xml"));
            }
        }

        [Fact]
        public void StatusFileIsCreatedAndUpdatedInTheUpdaterFolder()
        {
            using (Sandbox run = new Sandbox())
            {
                Directory.CreateDirectory(run.Root + Updater7);
                Step(run, "status");
                XElement status = XElement.Load(run.Root + Updater7 + "HPSFupdate.xml");
                Assert.Equal("0", (string)status.Element("Pending"));
                Assert.Equal("pass", (string)status.Element("UPDATE").Element("Status"));
                Assert.Equal("2", (string)status.Element("UPDATE").Element("Attempts"));
            }
        }
    }
}
