// Stand-in written for this project for the CertEnroll COM library (CERTENROLLLib); not the vendor's code.
// There is no COM here and Mono has no CertificateRequest, so the self-signed certificate is built, signed
// and packed as PKCS#12 with BouncyCastle. Only the members that the callers use are present.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using Org.BouncyCastle.Asn1;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Generators;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Math;
using Org.BouncyCastle.Pkcs;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using BcX509Certificate = Org.BouncyCastle.X509.X509Certificate;

namespace CERTENROLLLib
{
    public enum X509CertificateEnrollmentContext { ContextMachine }
    public enum X509PrivateKeyExportFlags { XCN_NCRYPT_ALLOW_PLAINTEXT_EXPORT_FLAG }
    public enum X509KeySpec { XCN_AT_SIGNATURE }
    public enum ObjectIdGroupId { XCN_CRYPT_HASH_ALG_OID_GROUP_ID }
    public enum ObjectIdPublicKeyFlags { XCN_CRYPT_OID_INFO_PUBKEY_ANY }
    public enum AlgorithmFlags { AlgorithmFlagsNone }
    public enum X500NameFlags { XCN_CERT_NAME_STR_NONE }
    public enum EncodingType { XCN_CRYPT_STRING_BASE64 }
    public enum InstallResponseRestrictionFlags { AllowUntrustedCertificate }
    public enum PFXExportOptions { PFXExportChainWithRoot }

    public interface IX509PrivateKey
    {
        X509PrivateKeyExportFlags ExportPolicy { get; set; }
        X509KeySpec KeySpec { get; set; }
        int Length { get; set; }
        bool MachineContext { get; set; }
        string ProviderName { get; set; }
        void Create();
    }

    /// <summary>An RSA key pair of <see cref="Length"/> bits, made by <see cref="Create"/>.</summary>
    [ComVisible(true), ProgId("X509Enrollment.CX509PrivateKey")]
    public class CX509PrivateKey : IX509PrivateKey
    {
        public X509PrivateKeyExportFlags ExportPolicy { get; set; }
        public X509KeySpec KeySpec { get; set; }
        public int Length { get; set; }
        public bool MachineContext { get; set; }
        public string ProviderName { get; set; }
        internal AsymmetricCipherKeyPair KeyPair { get; private set; }

        public void Create()
        {
            var generator = new RsaKeyPairGenerator();
            generator.Init(new KeyGenerationParameters(new SecureRandom(), Length));
            KeyPair = generator.GenerateKeyPair();
        }
    }

    public class CObjectId
    {
        internal string Value { get; private set; }

        /// <summary>Takes the OID of a hash algorithm name such as "SHA512".</summary>
        public void InitializeFromAlgorithmName(ObjectIdGroupId groupId, ObjectIdPublicKeyFlags keyFlags, AlgorithmFlags algorithmFlags, string algorithmName)
        {
            Value = CryptoConfig.MapNameToOID(algorithmName) ?? throw new CryptographicException("Unknown algorithm: " + algorithmName);
        }

        public void InitializeFromValue(string value) => Value = value;
    }

    public class CObjectIds : List<CObjectId> { }

    public class CX500DistinguishedName
    {
        internal X509Name Name { get; private set; }

        public void Encode(string name, X500NameFlags flags) => Name = new X509Name(name);
    }

    public class CX509Extension
    {
        internal string ObjectId { get; set; }
        internal Asn1Encodable Value { get; set; }
    }

    public class CX509Extensions : List<CX509Extension> { }

    public class CX509ExtensionEnhancedKeyUsage : CX509Extension
    {
        public void InitializeEncode(CObjectIds usages)
        {
            ObjectId = X509Extensions.ExtendedKeyUsage.Id;
            Value = new DerSequence(usages.Select(u => (Asn1Encodable)new DerObjectIdentifier(u.Value)).ToArray());
        }
    }

    /// <summary>A self-signed certificate request: <see cref="Encode"/> signs the certificate with the private key.</summary>
    public class CX509CertificateRequestCertificate
    {
        public CX500DistinguishedName Subject { get; set; }
        public CX500DistinguishedName Issuer { get; set; }
        public DateTime NotBefore { get; set; }
        public DateTime NotAfter { get; set; }
        public CObjectId HashAlgorithm { get; set; }
        public CX509Extensions X509Extensions { get; } = new CX509Extensions();
        internal CX509PrivateKey PrivateKey { get; private set; }
        internal BcX509Certificate Certificate { get; private set; }

        public void InitializeFromPrivateKey(X509CertificateEnrollmentContext context, CX509PrivateKey privateKey, string templateName)
        {
            PrivateKey = privateKey;
        }

        public void Encode()
        {
            var random = new SecureRandom();
            var generator = new X509V3CertificateGenerator();
            generator.SetSerialNumber(new BigInteger(63, random).Add(BigInteger.One));
            generator.SetSubjectDN(Subject.Name);
            generator.SetIssuerDN(Issuer.Name);
            generator.SetNotBefore(NotBefore);
            generator.SetNotAfter(NotAfter);
            generator.SetPublicKey(PrivateKey.KeyPair.Public);
            foreach (var extension in X509Extensions)
                generator.AddExtension(extension.ObjectId, false, extension.Value);

            // "SHA-512" becomes the signature algorithm "SHA512WITHRSA".
            var hashName = DigestUtilities.GetAlgorithmName(new DerObjectIdentifier(HashAlgorithm.Value)).Replace("-", "");
            Certificate = generator.Generate(new Asn1SignatureFactory(hashName + "WITHRSA", PrivateKey.KeyPair.Private, random));
        }
    }

    public interface IX509Enrollment2
    {
        string CertificateFriendlyName { get; set; }
        void InitializeFromRequest(CX509CertificateRequestCertificate request);
        string CreateRequest(EncodingType encoding);
        void InstallResponse(InstallResponseRestrictionFlags restrictions, string response, EncodingType encoding, string password);
        string CreatePFX(string password, PFXExportOptions exportOptions, EncodingType encoding);
    }

    /// <summary>
    /// Issues the request's own certificate: InstallResponse adds it with its key to the LocalMachine "My"
    /// store, and CreatePFX exports both as base64 PKCS#12 whose entry is named after CertificateFriendlyName
    /// (Mono can't set X509Certificate2.FriendlyName).
    /// </summary>
    public class CX509Enrollment : IX509Enrollment2
    {
        private CX509CertificateRequestCertificate _request;
        private BcX509Certificate _installed;

        public string CertificateFriendlyName { get; set; }

        public void InitializeFromRequest(CX509CertificateRequestCertificate request) => _request = request;

        public string CreateRequest(EncodingType encoding) => Convert.ToBase64String(_request.Certificate.GetEncoded());

        public void InstallResponse(InstallResponseRestrictionFlags restrictions, string response, EncodingType encoding, string password)
        {
            var certificate = new X509CertificateParser().ReadCertificate(Convert.FromBase64String(response));
            if (!certificate.GetPublicKey().Equals(_request.PrivateKey.KeyPair.Public))
                throw new CryptographicException("The response does not match the private key of the request.");
            _installed = certificate;

            var pfx = Convert.FromBase64String(CreatePFX(string.Empty, PFXExportOptions.PFXExportChainWithRoot, encoding));
            var flags = X509KeyStorageFlags.Exportable | X509KeyStorageFlags.MachineKeySet | X509KeyStorageFlags.PersistKeySet;
            var store = new X509Store(StoreName.My, StoreLocation.LocalMachine);
            store.Open(OpenFlags.ReadWrite);
            store.Add(new X509Certificate2(pfx, string.Empty, flags));
            store.Close();
        }

        public string CreatePFX(string password, PFXExportOptions exportOptions, EncodingType encoding)
        {
            if (_installed == null)
                throw new InvalidOperationException("No certificate has been installed for this enrollment.");

            var pkcs12 = new Pkcs12StoreBuilder().Build();
            pkcs12.SetKeyEntry(CertificateFriendlyName ?? string.Empty, new AsymmetricKeyEntry(_request.PrivateKey.KeyPair.Private),
                new[] { new X509CertificateEntry(_installed) });
            using (var stream = new MemoryStream())
            {
                pkcs12.Save(stream, (password ?? string.Empty).ToCharArray(), new SecureRandom());
                return Convert.ToBase64String(stream.ToArray());
            }
        }
    }
}
