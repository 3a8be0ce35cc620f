using AlroRex.Extensions;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Security.Cryptography;

namespace AlroRex.Crypto
{
    /// <summary>
    /// Signs what the publisher sends to the cloud with its own key, and checks what the cloud sends back
    /// against the cloud's two public keys (PEM) kept in the settings. Both sides use SHA-256 with PKCS#1 padding.
    /// </summary>
    public static class CryptoUtilities
    {
        public static readonly HashAlgorithmName HashAlgorithm = HashAlgorithmName.SHA256;

        public const RSASignaturePaddingMode SignaturePadding = RSASignaturePaddingMode.Pkcs1;

        public static byte[] Sign(byte[] data, RSA rsa) => rsa.SignData(data, HashAlgorithm, RSASignaturePadding.Pkcs1);

        public static bool Verify(ICoreSettingsService coreSettingsService, Cloud.Api.Users.GetPublisherAccessTokenResponseModel response, VelverenLogger logger)
        {
            if (response?.Payload == null || response.Signature == null)
            {
                logger?.LogError("The cloud's answer carries no signed payload.");
                return false;
            }

            var settings = coreSettingsService.GetCoreSettings();
            foreach (var publicKey in new[] { settings.PublicKey1, settings.PublicKey2 })
            {
                if (string.IsNullOrWhiteSpace(publicKey)) continue;
                try
                {
                    using var rsa = RSA.Create();
                    rsa.ImportFromPem(publicKey);
                    if (rsa.VerifyData(response.Payload, response.Signature, HashAlgorithm, RSASignaturePadding.Pkcs1)) return true;
                }
                catch (Exception ex) when (ex is CryptographicException or FormatException)
                {
                    logger?.LogException("while checking the cloud's signature with a stored public key", ex);
                }
            }

            logger?.LogError("The cloud's signature matches neither stored public key.");
            return false;
        }
    }
}
