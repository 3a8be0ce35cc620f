// Stand-in written for this project for the update server's own CAB signing entry point (SignCabExForPublishingWithTimeStamp).
// The stand-in keeps only the public part of the signing certificate, so signing here records the certificate's
// thumbprint, the CAB's SHA-256 hash and the timestamp server in <cab>.sig; PublishSignedPackage checks that record.
// Not the vendor's code.
using System;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

namespace Microsoft.UpdateServices.Administration
{
    public static class WsusCabSigning
    {
        /// <summary>No signing certificate is configured on the update server.</summary>
        public const uint NoCertificate = 0x80092004;

        /// <summary>The CAB file does not exist.</summary>
        public const uint FileNotFound = 0x80070002;

        /// <summary>Signs the CAB with the signing certificate of the update server named by AdminProxy; 0 on success.</summary>
        public static uint SignCabExForPublishingWithTimeStamp(string cabFile, string timestampServerUrl)
        {
            var server = (FolderUpdateServer)AdminProxy.GetUpdateServer();
            if (!File.Exists(cabFile))
            {
                return FileNotFound;
            }

            if (!File.Exists(server.CertificateFile))
            {
                return NoCertificate;
            }

            File.WriteAllLines(cabFile + ".sig", new[] { Thumbprint(server.CertificateFile), Hash(cabFile), timestampServerUrl ?? string.Empty });
            return 0;
        }

        internal static void Verify(string certificateFile, string cabFile)
        {
            string signature = cabFile + ".sig";
            string[] lines = File.Exists(signature) ? File.ReadAllLines(signature) : new string[0];
            if (!File.Exists(certificateFile) || lines.Length < 2 || lines[0] != Thumbprint(certificateFile) || lines[1] != Hash(cabFile))
            {
                throw new InvalidOperationException($"{Path.GetFileName(cabFile)} is not signed with the update server's signing certificate.");
            }
        }

        private static string Thumbprint(string certificateFile)
        {
            using (var certificate = new X509Certificate2(certificateFile))
            {
                return certificate.Thumbprint;
            }
        }

        private static string Hash(string file)
        {
            using (var sha256 = SHA256.Create())
            using (var stream = File.OpenRead(file))
            {
                return string.Concat(sha256.ComputeHash(stream).Select(b => b.ToString("X2")));
            }
        }
    }
}
