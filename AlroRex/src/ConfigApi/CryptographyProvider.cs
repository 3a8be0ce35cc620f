using System;
using System.Security.Cryptography;
using AlroRex.Extensions;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Crypto
{
    /// <summary>
    /// The publisher's persisted RSA key, kept under a name in a CNG key storage provider
    /// (CoreSettings.KeyProvider). Opening a name that has no key yet creates one and sets
    /// KeyCreated. Rsa signs with the key; PublicKey is its public half as PEM.
    /// </summary>
    public sealed class CryptographyProvider : IDisposable
    {
        private readonly CngKey _key;

        public CryptographyProvider(string keyProvider, string keyName, VelverenLogger logger)
        {
            var provider = new CngProvider(keyProvider);
            if (CngKey.Exists(keyName, provider))
            {
                _key = CngKey.Open(keyName, provider);
            }
            else
            {
                logger?.LogDebug($"Creating key {keyName} in {keyProvider}");
                _key = CngKey.Create(CngAlgorithm.Rsa, keyName, new CngKeyCreationParameters { Provider = provider });
                KeyCreated = true;
            }

            Rsa = new RSACng(_key);
        }

        public bool KeyCreated { get; }

        public RSA Rsa { get; }

        public string PublicKey => Rsa.ExportToPem(RsaPublicKeyFormat.SubjectPublicKeyInfo);

        /// <summary>Deletes the named key; a name with no key is left alone.</summary>
        public static void DeleteKey(string keyProvider, string keyName, VelverenLogger logger)
        {
            var provider = new CngProvider(keyProvider);
            if (!CngKey.Exists(keyName, provider))
                return;

            CngKey.Open(keyName, provider).Delete();
            logger?.LogDebug($"Deleted key {keyName} from {keyProvider}");
        }

        public void Dispose()
        {
            Rsa.Dispose();
            _key.Dispose();
        }
    }
}
