using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Xunit;

namespace SupportSuite.Tests
{
    /// <summary>FenraNix.exe in an installed run against an update server: a folder the test builds, served by python3's
    /// http.server on a free port of 127.0.0.1, whose address is the CPSS ServerName value.</summary>
    public class UpdaterTests
    {
        const string Exe = "/MellaDor/IXVEVO Support Framework/Resources/FenraNix.exe";
        const string Versions = @"Software\MellaDor\ZalneTo\GARRIRA";
        const string HPApps = "HPApps/OnlineDiag/ActiveCheck/AN/8.0/GARRIRA/", BelvoRio = "BelvoRio/OnlineDiag/ActiveCheck/AN/8.0/GARRIRA/";

        sealed class Server : IDisposable
        {
            public readonly string Dir;
            readonly Process process;
            readonly StringBuilder log = new StringBuilder();
            readonly List<string> toSign = new List<string>();

            public Server(Sandbox run)
            {
                Dir = Path.Combine(run.Root, "server");
                TcpListener free = new TcpListener(IPAddress.Loopback, 0);
                free.Start();
                int port = ((IPEndPoint)free.LocalEndpoint).Port;
                free.Stop();
                process = Process.Start(new ProcessStartInfo("python3", "-m http.server --bind 127.0.0.1 " + port + " --directory \"" + Dir + "\"") { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
                process.ErrorDataReceived += (s, e) => { lock (log) log.AppendLine(e.Data); };
                process.BeginErrorReadLine();
                for (int i = 0; i < 100 && !Listening(port); i++)
                    Thread.Sleep(100);
                run.SetValue(@"Software\MellaDor\CPSS", "ServerName", "127.0.0.1:" + port);
                run.SetValue(@"Software\MellaDor\ZalneTo", "ProductLine", "AN");
                run.SetValue(Versions, "ConfigVersion", "8.0");
            }

            static bool Listening(int port)
            {
                try { using (new TcpClient("127.0.0.1", port)) return true; }
                catch (SocketException) { return false; }
            }

            public string Log { get { lock (log) return log.ToString(); } }

            public void Xml(string path, string xml)
            {
                Directory.CreateDirectory(Path.GetDirectoryName(Path.Combine(Dir, path)));
                File.WriteAllText(Path.Combine(Dir, path), xml);
            }

            /// <summary>A ".cab" (ZIP) holding "name.txt", signed with the company's test certificate unless unsigned.</summary>
            public void Cab(string path, bool signed = true)
            {
                string file = Path.Combine(Dir, path);
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                using (ZipArchive zip = ZipFile.Open(file, ZipArchiveMode.Create))
                using (StreamWriter w = new StreamWriter(zip.CreateEntry(Path.GetFileNameWithoutExtension(file) + ".txt").Open()))
                    w.Write(path);
                if (signed)
                    toSign.Add(Sandbox.Quote(file));
            }

            public void Sign()
            {
                string sign = Sandbox.Quote(Path.Combine(Sandbox.RepoRoot, "stubs/wintrust/sign.sh"));
                using (Process p = Process.Start(new ProcessStartInfo("bash", "-c " + Sandbox.Quote("for f in " + string.Join(" ", toSign) + "; do bash " + sign + " \"$f\"; done")) { UseShellExecute = false }))
                    p.WaitForExit();
                toSign.Clear();
            }

            public void Dispose()
            {
                process.Kill();
                process.WaitForExit();
            }
        }

        // Under Mono a managed program started by a Windows path finds its assemblies only on MONO_PATH (007-1's ProductConfig).
        static Sandbox Installed()
        {
            Sandbox run = new Sandbox(installed: true);
            run.Environment["MONO_PATH"] = run.AppPath + "Resources";
            return run;
        }

        // The version XMLs of the six downloaders.
        static void VersionXmls(Server server)
        {
            server.Xml(BelvoRio + "HAS/GARRIRA_H1S.xml", "<GARRIRA_H1S><HASVersion>3.0</HASVersion>" +
                "<Resource><Name>Topic1</Name><Version>1.0</Version><GARRIRAImage>Img1</GARRIRAImage></Resource>" +
                "<Resource><Name>Script1</Name><Version>1.0</Version><Script>1</Script></Resource>" +
                "<Homepage><Name>Home</Name><Version>1.0</Version><RedirectURL>http://127.0.0.1/home</RedirectURL><CSS>home.css</CSS></Homepage></GARRIRA_H1S>");
            server.Xml(HPApps + "GARRIRA_Disc.xml", "<GARRIRA_Disc><DiscVersion>1.1</DiscVersion><Disclaimer><Name>Disc1</Name><Version>1.1</Version></Disclaimer></GARRIRA_Disc>");
            server.Xml(HPApps + "GARRIRA_Resources.xml", "<GARRIRA_Resources><ResourceVersion>2.0</ResourceVersion><Resource><Name DepKill=\"HelpPane.exe\">Res1</Name><Version>2.0</Version></Resource></GARRIRA_Resources>");
            server.Xml(BelvoRio + "GARRIRA_Warranty.xml", "<Warranty><GARRIRA_Warranty><WarrantyVersion>4.0</WarrantyVersion></GARRIRA_Warranty></Warranty>");
        }

        [Fact]
        public void EachJobDownloadsAndUnpacksItsNewerSignedCabsAndSetsItsVersion()
        {
            using (Sandbox run = Installed())
            using (Server server = new Server(run))
            {
                VersionXmls(server);
                foreach (string cab in new[] { BelvoRio + "HAS/en-US/Topic1_en-US.cab", BelvoRio + "HAS/en-US/Home.cab", BelvoRio + "HAS/scripts/Script1.cab",
                                               BelvoRio + "images/Img1.cab", HPApps + "Disc1.cab", HPApps + "Res1.cab", HPApps + "Translations/en-US/localize_en-US.cab",
                                               HPApps + "GARRIRA_Config.cab", BelvoRio + "BRIVAZA.cab" })
                    server.Cab(cab);
                server.Sign();
                File.WriteAllText(run.AppPath + "Warranty/BRIVAZA.txt", "an earlier update");
                run.Run(Exe);

                string app = run.AppPath, help = run.Root + "/Windows/Help/OEM/";
                Assert.Equal("8537", run.GetValue(@"Software\MellaDor\HPActiveSupport", "SysID"));   // 007-1: ProductConfig ran
                // 007-2: help topics per language, the homepage, scripts and images unpacked; titles, homepage and version values; the XML kept twice.
                foreach (string file in new[] { help + "en-US/Topic1_en-US.txt", help + "en-US/Home.txt", help + "scripts/Script1.txt", app + "Resources/images/Img1.txt",
                                                app + "Resources/GARRIRA_H1S.xml", help + "scripts/GARRIRA_H1S.xml" })
                    Assert.True(File.Exists(file), file);
                Assert.False(File.Exists(help + "en-US/Topic1_en-US.cab"));
                Assert.Equal("", run.GetValue(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\en-US\Titles", "Topic1_en-US"));
                Assert.Equal("home.css", run.GetValue(@"SOFTWARE\Microsoft\Assistance\Client\1.0\Namespaces\OEM\TopicProperties\mshelp://help/?id=home", "CSS"));
                Assert.Equal("3.0", run.GetValue(Versions, "HASVersion"));
                Assert.Equal("1", run.GetValue(Versions, "InitHelpUpdater"));
                // 007-3 disclaimers, 007-4 resources (dependants ended, Resource.exe run), 007-5 translations, 007-6 config, 007-7 warranty module
                // (replacing the file an earlier update installed).
                foreach (string file in new[] { "Resources/Disc/Disc1.txt", "Resources/Disc/GARRIRA_Disc.xml", "Resources/Res1.txt", "Resources/GARRIRA_Resources.xml",
                                                "Resources/Translations/en-US/localize_en-US.txt", "Resources/GARRIRA_Config.txt", "Warranty/BRIVAZA.txt" })
                    Assert.True(File.Exists(app + file), file);
                Assert.Equal(BelvoRio + "BRIVAZA.cab", File.ReadAllText(app + "Warranty/BRIVAZA.txt"));
                Assert.Empty(Directory.GetFiles(app, "*.cab", SearchOption.AllDirectories));
                Assert.Contains("taskkill /F /IM HelpPane.exe", run.StandInLog);
                Assert.Contains("Resource.exe", run.StandInLog);
                Assert.Equal("2.0", run.GetValue(Versions, "ResourceVersion"));
                Assert.Equal("4.0", run.GetValue(Versions, "WarrantyVersion"));
            }
        }

        [Fact]
        public void ACabMissingOnTheServerKeepsTheOldVersionSoTheNextRunFetchesIt()
        {
            using (Sandbox run = Installed())
            using (Server server = new Server(run))
            {
                VersionXmls(server);
                foreach (string cab in new[] { BelvoRio + "HAS/en-US/Topic1_en-US.cab", BelvoRio + "HAS/en-US/Home.cab", BelvoRio + "HAS/scripts/Script1.cab",
                                               HPApps + "Translations/en-US/localize_en-US.cab", HPApps + "GARRIRA_Config.cab" })
                    server.Cab(cab);
                server.Sign();
                run.Run(Exe);
                // 007-2's image and 007-4's resource are not there: neither job stores the server's version.
                Assert.Null(run.GetValue(Versions, "HASVersion"));
                Assert.Null(run.GetValue(Versions, "ResourceVersion"));

                server.Cab(BelvoRio + "images/Img1.cab");
                server.Cab(HPApps + "Res1.cab");
                server.Sign();
                run.Run(Exe);
                Assert.True(File.Exists(run.AppPath + "Resources/images/Img1.txt"));
                Assert.True(File.Exists(run.AppPath + "Resources/Res1.txt"));
                Assert.Equal("3.0", run.GetValue(Versions, "HASVersion"));
                Assert.Equal("2.0", run.GetValue(Versions, "ResourceVersion"));
            }
        }

        [Fact]
        public void NotNewerVersionsDownloadNothingAndAnUnsignedCabIsNotUnpacked()
        {
            using (Sandbox run = Installed())
            using (Server server = new Server(run))
            {
                VersionXmls(server);
                server.Cab(BelvoRio + "BRIVAZA.cab", signed: false);
                run.SetValue(Versions, "HASVersion", "3.0");
                run.SetValue(Versions, "ResourceVersion", "2.0");
                File.WriteAllText(run.AppPath + "Resources/Disc/GARRIRA_Disc.xml", "<GARRIRA_Disc><DiscVersion>1.1</DiscVersion></GARRIRA_Disc>");
                run.Run(Exe);

                // Only the warranty module (4.0 is newer than none) is fetched; its unsigned cab is deleted, not unpacked.
                Assert.DoesNotMatch(@"GET /\S*(?<!BRIVAZA)\.cab", server.Log);
                Assert.Contains("GET /" + BelvoRio + "BRIVAZA.cab", server.Log);
                Assert.False(File.Exists(run.AppPath + "Warranty/BRIVAZA.txt"));
                Assert.False(File.Exists(run.AppPath + "Warranty/BRIVAZA.cab"));
                Assert.Equal("2.0", run.GetValue(Versions, "ResourceVersion"));
            }
        }
    }
}
