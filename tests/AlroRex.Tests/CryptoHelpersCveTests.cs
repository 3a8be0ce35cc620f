using System;
using System.IO;
using System.Net;
using System.Net.Security;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.CVE;
using AlroRex.Certificate;
using AlroRex.Factories;
using AlroRex.Helpers;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using TordeNia.CVE;
using TordeNia.Dtos;
using TordeNia.Telemetry;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    public class CryptoHelpersCveTests
    {
        [Fact]
        public void Settings_encryption_round_trips_and_refuses_bad_key_material()
        {
            var crypto = new VelverenCrypto("private-key", "salt-1234", "0123456789abcdef");

            var cipher = crypto.Encrypt("secret ä");
            Assert.NotEqual("secret ä", cipher);
            Assert.Equal("secret ä", crypto.Decrypt(cipher));
            Assert.Equal(string.Empty, crypto.Encrypt(null));

            // Another key set does not give the plain text back.
            Assert.NotEqual("secret ä", TryDecrypt(new VelverenCrypto("other-key", "salt-1234", "0123456789abcdef"), cipher));

            var shortIv = new VelverenCrypto("private-key", "salt-1234", "short");
            Assert.Throws<SettingsCryptoKeyException>(() => shortIv.Encrypt("secret"));
            Assert.Throws<SettingsCryptoKeyException>(() => new VelverenCrypto("", "salt-1234", "0123456789abcdef").Decrypt(cipher));
        }

        private static string TryDecrypt(VelverenCrypto crypto, string cipher)
        {
            try
            {
                return crypto.Decrypt(cipher);
            }
            catch (Exception)
            {
                return null;
            }
        }

        [Fact]
        public async System.Threading.Tasks.Task File_hashes_give_lowercase_hex_digests_and_the_scup_digest()
        {
            var path = Path.GetTempFileName();
            try
            {
                var content = Encoding.ASCII.GetBytes("RallaTix package content");
                File.WriteAllBytes(path, content);

                var hashes = await VelverenHelpers.GetFileHashAsync(path, CancellationToken.None);

                byte[] sha1, sha256;
                using (var algorithm = System.Security.Cryptography.SHA1.Create()) sha1 = algorithm.ComputeHash(content);
                using (var algorithm = System.Security.Cryptography.SHA256.Create()) sha256 = algorithm.ComputeHash(content);
                Assert.Equal(BitConverter.ToString(sha1).Replace("-", "").ToLowerInvariant(), hashes[HashAlgorithm.SHA1]);
                Assert.Equal(BitConverter.ToString(sha256).Replace("-", "").ToLowerInvariant(), hashes[HashAlgorithm.SHA256]);
                Assert.Equal(Convert.ToBase64String(sha1), hashes[HashAlgorithm.SCUPDigest]);
            }
            finally
            {
                File.Delete(path);
            }
        }

        [Fact]
        public void Cve_counts_are_distinct_per_source_and_status()
        {
            var package = new PackageDto { ID = Guid.NewGuid() };
            var patches = new CvePatchCollection
            {
                new CvePatch("CVE-1", package, CvePatchSource.Catalog),
                new CvePatch("CVE-1", package, CvePatchSource.Catalog),
                new CvePatch("CVE-1", package, CvePatchSource.Wsus),
                new CvePatch("CVE-2", package, CvePatchSource.Wsus),
                new CvePatch("CVE-3"),
            };

            Assert.Equal(1, patches.CatalogPatchCount);
            Assert.Equal(2, patches.WsusPatchCount);
            Assert.Equal(1, patches.UnknownPatchCount);
            Assert.Equal(3, patches.TotalPatchCount);
            Assert.True(patches.Contains(package.ID, CvePatchSource.Wsus));
            Assert.False(patches.Contains(Guid.NewGuid(), CvePatchSource.Wsus));
        }

        [Fact]
        public void Self_signed_signing_certificate_is_created_and_checked()
        {
            var certificate = CertManager.CreateSelfSignedCertificate("RallaTix Test Signing", "test", 1, 2048);

            Assert.True(certificate.HasPrivateKey);
            Assert.True(CertManager.IsSelfSigned(certificate));
            Assert.True(CertManager.IsCodeSigning(certificate));
            Assert.Equal(CertManager.CertVerificationFailedReasons.None, CertManager.CheckCertificateValidity(certificate));

            var weak = CertManager.CreateSelfSignedCertificate("RallaTix Test Signing", "test", 1, 1024);
            Assert.Equal(CertManager.CertVerificationFailedReasons.Weak_Private_Key, CertManager.CheckCertificateValidity(weak));
        }

        /// <summary>Sends usage the way the framework does over TLS: its handshake asks the process's certificate callback.</summary>
        private sealed class TlsUsageSend : IUsageService
        {
            public bool Sent { get; private set; }

            public Task<TelemetrySendOutcome> SendHeartbeatAsync(DateTime heartbeat) => throw new NotSupportedException();

            public Task<bool> SendUsageAsync(PublisherUsage publisherUsage) => Task.FromResult(true);

            public Task SendUsageDetailsAsync(PublisherUsage publisherUsage)
            {
                var callback = ServicePointManager.ServerCertificateValidationCallback;
                Sent = Task.Run(() => callback == null || callback(WebRequest.CreateHttp("https://usage.example/"), null, null, SslPolicyErrors.None)).Wait(TimeSpan.FromSeconds(5));
                return Task.CompletedTask;
            }
        }

        [Fact]
        public void A_pinning_failure_is_reported_past_the_pinning_that_failed()
        {
            string folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "AlroRexPinning_" + Guid.NewGuid().ToString("N"))).FullName;
            var usage = new TlsUsageSend();
            var validator = new LegacyCertificateValidationManager(new TallaLin.Implementations.Registry(@"SOFTWARE\AlroRexTests"), null,
                new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef"),
                new ProxyFactory(null, null), null, usage, new VelverenLogger("pinning", () => new VelverenLoggerConfiguration()));
            validator.ConfigureCertPinning();
            try
            {
                Assert.False(validator.ValidateServerCertificate(WebRequest.CreateHttp("https://api.rallatix.com/"), null, null, SslPolicyErrors.RemoteCertificateChainErrors));
                Assert.True(usage.Sent);
            }
            finally
            {
                validator.UnconfigureCertPinning();
                Directory.Delete(folder, true);
            }
        }
    }
}
