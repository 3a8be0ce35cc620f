// Stand-in written for this project for the WSUS administration API (Microsoft.UpdateServices.Administration):
// the update server keeps its configuration and signing certificate in a folder named by the environment
// variable or app setting "WsusStandInFolder" (default: <local application data>/WsusStandIn), and the signing
// certificate also in the local machine's "WSUS" certificate store. Not the vendor's code.
using System;
using System.Configuration;
using System.IO;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;

namespace Microsoft.UpdateServices.Administration
{
    public static class AdminProxy
    {
        public const string FolderSetting = "WsusStandInFolder";

        public static IUpdateServer GetUpdateServer()
        {
            string folder = Environment.GetEnvironmentVariable(FolderSetting);
            if (string.IsNullOrEmpty(folder))
            {
                folder = ConfigurationManager.AppSettings[FolderSetting];
            }

            if (string.IsNullOrEmpty(folder))
            {
                folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "WsusStandIn");
            }

            Directory.CreateDirectory(folder);
            return new FolderUpdateServer(folder);
        }
    }

    public partial interface IUpdateServer
    {
        IUpdateServerConfiguration GetConfiguration();
    }

    public partial interface IUpdateServerConfiguration
    {
        void SetSigningCertificate(string pfxPath, string password);

        void SetSigningCertificate();

        void GetSigningCertificate(string exportPath);

        void Save();
    }

    public class WsusInvalidServerException : Exception
    {
        public WsusInvalidServerException(string message) : base(message)
        {
        }
    }

    internal partial class FolderUpdateServer : IUpdateServer
    {
        private readonly string _folder;

        public FolderUpdateServer(string folder)
        {
            _folder = folder;
        }

        public IUpdateServerConfiguration GetConfiguration()
        {
            return new FolderUpdateServerConfiguration(_folder);
        }
    }

    /// <summary>
    /// Keeps the signing certificate (public part, DER) as SigningCertificate.cer in the server folder and, as a WSUS
    /// server does, in the local machine's "WSUS" certificate store, where it replaces the one set before.
    /// A new certificate only takes effect on Save().
    /// </summary>
    internal partial class FolderUpdateServerConfiguration : IUpdateServerConfiguration
    {
        private const string StoreName = "WSUS";
        private readonly string _certificateFile;
        private byte[] _pendingCertificate;

        public FolderUpdateServerConfiguration(string folder)
        {
            _certificateFile = Path.Combine(folder, "SigningCertificate.cer");
        }

        public void SetSigningCertificate(string pfxPath, string password)
        {
            using (var certificate = new X509Certificate2(pfxPath, password))
            {
                _pendingCertificate = certificate.Export(X509ContentType.Cert);
            }
        }

        /// <summary>Creates a new self-signed code signing certificate (with BouncyCastle, which also runs under Mono).</summary>
        public void SetSigningCertificate()
        {
            var random = new SecureRandom();
            var keys = new RsaKeyPairGenerator();
            keys.Init(new KeyGenerationParameters(random, 2048));
            AsymmetricCipherKeyPair pair = keys.GenerateKeyPair();
            var name = new X509Name("CN=WSUS Publishers Self-signed");
            var generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(BigInteger.ProbablePrime(120, random));
            generator.SetIssuerDN(name);
            generator.SetSubjectDN(name);
            generator.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            generator.SetNotAfter(DateTime.UtcNow.AddYears(5));
            generator.SetPublicKey(pair.Public);
            generator.AddExtension(X509Extensions.ExtendedKeyUsage, false, new ExtendedKeyUsage(KeyPurposeID.id_kp_codeSigning));
            _pendingCertificate = generator.Generate(new Asn1SignatureFactory("SHA256WITHRSA", pair.Private, random)).GetEncoded();
        }

        public void GetSigningCertificate(string exportPath)
        {
            if (!File.Exists(_certificateFile))
            {
                throw new FileNotFoundException("The system cannot find the file specified: no signing certificate is configured.", _certificateFile);
            }

            File.Copy(_certificateFile, exportPath, true);
        }

        public void Save()
        {
            if (_pendingCertificate != null)
            {
                using (var store = new X509Store(StoreName, StoreLocation.LocalMachine))
                using (var certificate = new X509Certificate2(_pendingCertificate))
                {
                    store.Open(OpenFlags.ReadWrite);
                    if (File.Exists(_certificateFile))
                    {
                        using (var previous = new X509Certificate2(_certificateFile))
                        {
                            store.Remove(previous);
                        }
                    }

                    store.Add(certificate);
                }

                File.WriteAllBytes(_certificateFile, _pendingCertificate);
                _pendingCertificate = null;
            }
        }
    }
}
