using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using System.Xml.Linq;

namespace SupportSuite.Tests
{
    /// <summary>
    /// A run folder of the suite laid out by layout.sh (its own registry, temp, Windows folder and stand-ins), in which a
    /// test runs the built programs under Mono. The suite's program folders are /MellaDor (Mono's Program Files folder is
    /// empty), so one sandbox exists at a time on the machine: the constructor waits for the previous one to end.
    /// </summary>
    public sealed class Sandbox : IDisposable
    {
        public static readonly string RepoRoot = FindRepoRoot();
        public readonly string Root;
        public readonly Dictionary<string, string> Environment = new Dictionary<string, string>();
        static readonly string lockPath = Path.Combine(Path.GetTempPath(), "ixvevo-suite-sandbox.lock");
        readonly string lockOwner;

        public Sandbox(bool installed = false)
        {
            // The lock file holds its owner's process and sandbox; a lock left by a process that ended is taken over.
            string owner = Process.GetCurrentProcess().Id + " " + Guid.NewGuid().ToString("N");
            while (true)
            {
                try
                {
                    using (StreamWriter w = new StreamWriter(new FileStream(lockPath, FileMode.CreateNew)))
                        w.Write(owner);
                    break;
                }
                catch (IOException)
                {
                    int pid;
                    if (int.TryParse((ReadLock() ?? "").Split(' ')[0], out pid) && !Directory.Exists("/proc/" + pid))
                        File.Delete(lockPath);
                    Thread.Sleep(200);
                }
            }
            lockOwner = owner;
            Root = Path.Combine(Path.GetTempPath(), "ixvevo-run-" + Guid.NewGuid().ToString("N"));
            try
            {
                Shell("bash", Quote(Path.Combine(RepoRoot, "layout.sh")) + " " + Quote(Root) + (installed ? " --installed" : ""), RepoRoot);
            }
            catch
            {
                Dispose();
                throw;
            }
        }

        public string AppPath { get { return "/MellaDor/IXVEVO Support Framework/"; } }
        public string Temp { get { return Path.Combine(Root, "Temp"); } }
        public string StandInLog { get { string f = Path.Combine(Root, "stand-ins.log"); return File.Exists(f) ? File.ReadAllText(f) : ""; } }

        /// <summary>Runs a program of the run folder (a path relative to it, or absolute) under Mono with the run's
        /// environment; windowed programs run under Xvfb, where answerDialogs presses Enter on each dialog.</summary>
        public Result Run(string exe, string args = "", bool windowed = false, bool answerDialogs = false, int timeoutSeconds = 300)
        {
            string command = "mono " + Quote(exe) + " " + args;
            if (answerDialogs)
                command = "{ " + command + " & } ; p=$!; while kill -0 $p 2>/dev/null; do sleep 1; xdotool key Return 2>/dev/null; done; wait $p";
            if (windowed)
                command = "xvfb-run -a bash -c " + Quote(command);
            return Shell("bash", "-c " + Quote(". ./env.sh && " + command), Root, timeoutSeconds);
        }

        Result Shell(string file, string args, string cwd, int timeoutSeconds = 300)
        {
            ProcessStartInfo psi = new ProcessStartInfo(file, args) { WorkingDirectory = cwd, UseShellExecute = false, RedirectStandardOutput = true, RedirectStandardError = true };
            foreach (KeyValuePair<string, string> e in Environment)
                psi.EnvironmentVariables[e.Key] = e.Value;
            using (Process p = Process.Start(psi))
            {
                string stderr = null;
                Thread errReader = new Thread(() => stderr = p.StandardError.ReadToEnd());
                errReader.Start();
                string stdout = p.StandardOutput.ReadToEnd();
                if (!p.WaitForExit(timeoutSeconds * 1000))
                    throw new TimeoutException(file + " " + args);
                errReader.Join();
                if (file == "bash" && args.Contains("layout.sh") && p.ExitCode != 0)
                    throw new InvalidOperationException("layout.sh failed: " + stderr);
                return new Result { ExitCode = p.ExitCode, Output = stdout, Error = stderr };
            }
        }

        public class Result
        {
            public int ExitCode;
            public string Output, Error;
        }

        string ValuesFile(string key, string hive)
        {
            string dir = hive == "CurrentUser" ? Path.Combine(Root, "home", ".mono", "registry", "CurrentUser") : Path.Combine(Root, "registry", hive);
            return Path.Combine(dir, key.ToLowerInvariant().Replace('\\', '/'), "values.xml");
        }

        /// <summary>A value of Mono's registry of this run (null when the key or value is missing).</summary>
        public string GetValue(string key, string name, string hive = "LocalMachine")
        {
            string file = ValuesFile(key, hive);
            if (!File.Exists(file))
                return null;
            XElement value = XElement.Load(file).Elements("value").FirstOrDefault(v => (string)v.Attribute("name") == name);
            return value == null ? null : value.Value;
        }

        public bool KeyExists(string key, string hive = "LocalMachine")
        {
            return Directory.Exists(Path.GetDirectoryName(ValuesFile(key, hive)));
        }

        /// <summary>Sets a value in this run's registry before a program runs ("string" or "int").</summary>
        public void SetValue(string key, string name, string value, string type = "string", string hive = "LocalMachine")
        {
            string file = ValuesFile(key, hive);
            Directory.CreateDirectory(Path.GetDirectoryName(file));
            XElement values = File.Exists(file) ? XElement.Load(file) : new XElement("values");
            values.Elements("value").Where(v => (string)v.Attribute("name") == name).Remove();
            values.Add(new XElement("value", new XAttribute("name", name), new XAttribute("type", type), value));
            values.Save(file);
        }

        public void Dispose()
        {
            try
            {
                Shell("rm", "-rf " + Quote(Root) + " /MellaDor", "/");
            }
            finally
            {
                if (ReadLock() == lockOwner)
                    File.Delete(lockPath);
            }
        }

        static string ReadLock()
        {
            try { return File.ReadAllText(lockPath); }
            catch (IOException) { return null; }
        }

        public static string Quote(string s)
        {
            return "'" + s.Replace("'", "'\\''") + "'";
        }

        static string FindRepoRoot()
        {
            string dir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(dir, "SupportSuite.slnx")))
                dir = Path.GetDirectoryName(dir);
            return dir;
        }
    }
}
