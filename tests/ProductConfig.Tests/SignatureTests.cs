using System.Diagnostics;
using System.IO;
using IXVEVO.SupportFramework.Common.Security;
using Xunit;

namespace SupportSuite.Tests
{
    public class SignatureTests
    {
        static void Bash(string dir, string command)
        {
            using (Process p = Process.Start(new ProcessStartInfo("bash", "-c " + Sandbox.Quote(command)) { WorkingDirectory = dir, UseShellExecute = false }))
                p.WaitForExit();
        }

        [Fact]
        public void VerifyHPSignatureAcceptsOnlyTheCompanysSignature()
        {
            string dir = Path.Combine(Path.GetTempPath(), "ixvevo-sign-" + Path.GetRandomFileName());
            string sign = Sandbox.Quote(Path.Combine(Sandbox.RepoRoot, "stubs/wintrust/sign.sh"));
            Directory.CreateDirectory(dir);
            try
            {
                // A ".cab" (ZIP) signed by the company, an unsigned PE, one signed by another subject and one by another
                // company whose name merely mentions the company.
                File.Copy(typeof(Validation).Assembly.Location, Path.Combine(dir, "unsigned.dll"));
                File.Copy(typeof(Validation).Assembly.Location, Path.Combine(dir, "other.dll"));
                File.Copy(typeof(Validation).Assembly.Location, Path.Combine(dir, "reseller.dll"));
                Bash(dir, "echo text > a.txt && zip -q company.cab a.txt && " + sign + " company.cab && " + sign + " other.dll 'CN=Other Corp' && " + sign + " reseller.dll 'CN=Velvito-Packard Reseller, O=Other Corp'");
                Assert.True(Validation.VerifyHPSignature(Path.Combine(dir, "company.cab")));
                Assert.False(Validation.VerifyHPSignature(Path.Combine(dir, "unsigned.dll")));
                Assert.False(Validation.VerifyHPSignature(Path.Combine(dir, "other.dll")));
                Assert.False(Validation.VerifyHPSignature(Path.Combine(dir, "reseller.dll")));
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }
    }
}
