using System;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace IXVEVO.SupportFramework.Common.Security
{
    /// <summary>
    /// Signature checks of files the suite downloads or loads.
    /// </summary>
    public static class Validation
    {
        /// <summary>
        /// True when the trust provider accepts the file's embedded Authenticode signature and the signer's
        /// organization is the company (as DrariRix's verifyHPSignature).
        /// </summary>
        public static bool VerifyHPSignature(string filePath)
        {
            try
            {
                if (WinTrust.VerifyEmbeddedSignature(filePath) == false)
                    return false;

                X509Certificate2 xcert = new X509Certificate2(X509Certificate.CreateFromSignedFile(filePath));
                return Array.Exists(xcert.SubjectName.Decode(X500DistinguishedNameFlags.UseNewLines).Split('\r', '\n'),
                    field => field.ToLower() == "o=velvito-packard");
            }
            catch (CryptographicException)
            {
                return false;
            }
        }
    }
}
