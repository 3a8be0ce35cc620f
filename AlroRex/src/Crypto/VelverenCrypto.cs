/*
 * Encrypts and decrypts strings with AES-256 in CBC mode and passes ciphertext around as Base64.
 * The key is derived with PBKDF2 from a passphrase and a salt, and the IV is the ASCII bytes of a
 * configured string. All three come from constructor arguments or, when those are null, from the
 * registry provider. Encrypt zero-pads the last block and Decrypt reads with no padding removal,
 * then trims trailing NULs, so the two methods only round-trip with each other. Failures are
 * logged when a logger is present and returned as an empty string.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Crypto
{
    public class VelverenCrypto
    {
        private readonly IRegistry _registryProvider;
        private readonly VelverenLogger _logger;
        private string _privateKey;
        private string _saltKey;
        private string _ivKey;
        /// <summary>
        /// The key fields stay null here, so every property read goes through the registry
        /// provider.
        /// </summary>
        public VelverenCrypto(IRegistry registryProvider, VelverenLogger logger = null)
        {
            _registryProvider = registryProvider;
            _logger = logger;
        }

        public VelverenCrypto(string privateKey, string saltKey, string ivKey, VelverenLogger logger = null)
        {
            _privateKey = privateKey;
            _saltKey = saltKey;
            _ivKey = ivKey;
            _logger = logger;
        }
        /// <summary>
        /// An explicit value wins; otherwise it is fetched through VelverenSecurity on each access
        /// and is not cached.
        /// </summary>
        private string PrivateKey
        {
            get => _privateKey ?? VelverenSecurity.GetPrivateKey(_registryProvider, false);
        }


        private string SaltKey
        {
            get => _saltKey ?? VelverenSecurity.GetSalt(_registryProvider, false);
        }

        private string IvKey
        {
            get => _ivKey ?? VelverenSecurity.GetIvKey(_registryProvider, false);
        }

        public string Decrypt(string encryptedText)
        {
            try
            {
                // Null or empty input skips all work and falls through to the empty-string return.
                if (!string.IsNullOrEmpty(encryptedText))
                {
                    byte[] cipherBytes = Convert.FromBase64String(encryptedText);
                    // 256 / 8 = 32 bytes selects AES-256, and Encrypt derives the key the same
                    // way, so the same passphrase and salt give the same key.
                    byte[] key = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey)).GetBytes(256 / 8);
                    // No padding mode matches Encrypt's zero padding, so the padding zeros stay in
                    // the output and are trimmed at the end.
                    using (AesCryptoServiceProvider cryptography = new()
                           {
                               Mode = CipherMode.CBC,
                               Padding = PaddingMode.None
                           })
                    {
                        // The ASCII IV must be 16 bytes, the AES block size, or CreateDecryptor
                        // throws and the catch returns an empty string.
                        ICryptoTransform decryptTransform = cryptography.CreateDecryptor(key, Encoding.ASCII.GetBytes(IvKey));
                        using (MemoryStream memoryStream = new(cipherBytes))
                        {
                            using (CryptoStream cryptoStream = new(memoryStream, decryptTransform, CryptoStreamMode.Read))
                            {
                                // Because no padding is stripped, the plaintext is exactly as long
                                // as the ciphertext, so this buffer always fits.
                                byte[] plainBytes = new byte[cipherBytes.Length];
                                int decryptLength = 0;
                                int read;
                                // Read may return fewer bytes than requested, so the loop runs
                                // until it returns 0.
                                while ((read = cryptoStream.Read(plainBytes, decryptLength, plainBytes.Length - decryptLength)) > 0)
                                {
                                    decryptLength += read;
                                }
                                memoryStream.Close();
                                cryptoStream.Close();

                                // For example, "hello" encrypts to one 16-byte block and decrypts
                                // to 5 characters plus 11 NULs, which TrimEnd removes.
                                return Encoding.UTF8.GetString(plainBytes, 0, decryptLength).TrimEnd('\0');
                            }
                        }
                    }
                }
            }
            catch (Exception e)
            {
                // Invalid Base64, a bad IV length or ciphertext that is not a whole number of
                // blocks ends up here.
                _logger?.LogError($"An error occurred while decrypting the password: {e.Message}");
            }

            return string.Empty;
        }

        public string Encrypt(string plainText)
        {
            try
            {
                // A null plainText throws here, and the catch turns that into an empty result.
                byte[] plainTextBytes = Encoding.UTF8.GetBytes(plainText);
                byte[] key = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey)).GetBytes(256 / 8);
                // The last block is filled with zero bytes, and input that is already a multiple
                // of 16 bytes gets no extra block.
                using (AesCryptoServiceProvider cryptography = new()
                       {
                           Mode = CipherMode.CBC,
                           Padding = PaddingMode.Zeros
                       })
                {
                    ICryptoTransform encryptTransform = cryptography.CreateEncryptor(key, Encoding.ASCII.GetBytes(IvKey));
                    byte[] cipherBytes;
                    using (MemoryStream memoryStream = new())
                    {
                        using (CryptoStream cryptoStream = new(memoryStream, encryptTransform, CryptoStreamMode.Write))
                        {
                            cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length);
                            // FlushFinalBlock writes the padded last block and must run before
                            // ToArray, or that block is missing.
                            cryptoStream.FlushFinalBlock();
                            cipherBytes = memoryStream.ToArray();
                            cryptoStream.Close();
                        }

                        memoryStream.Close();
                    }

                    return Convert.ToBase64String(cipherBytes);
                }
            }
            catch (Exception e)
            {
                _logger?.LogError($"An error occurred while encrypting the password: {e.Message}");
            }

            return string.Empty;
        }
    }
}
