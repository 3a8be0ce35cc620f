/*
 * Packages a source folder into an encrypted .intunewin file and can reverse each step. Create
 * zips the folder to a temporary file, hashes the zip with SHA-256, then writes the output as a
 * 32-byte HMAC slot, the IV, and the AES-encrypted zip. It then computes an HMAC-SHA256 under a
 * fresh random key over the IV and ciphertext and writes it into the slot. The returned
 * IntuneWinInfo carries the key, IV, HMAC key, HMAC and digest as Base64, plus sizes and names.
 * Decrypt skips the 48-byte header and undoes the encryption, and Unzip undoes the zipping.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Threading.Tasks;
using CylaTra;
using TordeNia.Intune;

namespace CyraTia
{
    public static class IntuneWinBuilder
    {
        public const int HMAC_KEY_LENGTH = 32;

        /// <summary>
        /// AesCryptoServiceProvider defaults to a 256-bit key and a 16-byte IV, and both are
        /// generated at random here before delegating.
        /// </summary>
        public static async Task<IntuneWinInfo> Create(string sourceFolder, string setupFile, string outputFolder)
        {
            var aesManaged = new AesCryptoServiceProvider();
            aesManaged.GenerateKey();
            aesManaged.GenerateIV();
            return await Create(sourceFolder, setupFile, outputFolder, aesManaged.Key, aesManaged.IV).ConfigureAwait(false);
        }

        public static async Task<IntuneWinInfo> Create(string sourceFolder, string setupFile, string outputFolder, byte[] encryptionKey, byte[] initializationVector)
        {
            using (var zipFile = new DisposableFile())
            {
                await ZipFiles(sourceFolder, zipFile.FullName).ConfigureAwait(false);
                // The digest is taken over the unencrypted zip, not over the .intunewin output.
                string sha256 = Convert.ToBase64String(await ComputeSHA256(zipFile.FullName).ConfigureAwait(false));
                var fileInfo = new FileInfo(setupFile);
                // setupFile is used only for naming and is returned as-is: for example "setup.exe"
                // gives "setup.intunewin" inside outputFolder.
                string fileName = Path.GetFileNameWithoutExtension(fileInfo.Name);
                string intuneWinFilePath = Path.Combine(outputFolder, fileName + ".intunewin");
                using (var intuneWinFileStream = new FileStream(intuneWinFilePath, FileMode.Create, FileAccess.ReadWrite))
                {
                    // Zeroed 32 byte (256 bit) placeholder, overwritten with the HMAC once the content is encrypted.
                    await intuneWinFileStream.WriteAsync(new byte[HMAC_KEY_LENGTH], 0, HMAC_KEY_LENGTH).ConfigureAwait(false);
                    // The IV sits in clear right after the HMAC slot; Decrypt's fixed offset of 48
                    // is this 32 plus a 16-byte IV.
                    await intuneWinFileStream.WriteAsync(initializationVector, 0, initializationVector.Length).ConfigureAwait(false);
                    await Encrypt(zipFile.FullName, intuneWinFileStream, encryptionKey, initializationVector).ConfigureAwait(false);
                    // Encryption leaves the position at the end; moving to just past the slot
                    // makes the HMAC cover the IV and the ciphertext but not the slot itself.
                    intuneWinFileStream.Seek(HMAC_KEY_LENGTH, SeekOrigin.Begin);
                    var hmacSettings = await ComputeHMAC(intuneWinFileStream).ConfigureAwait(false);
                    if(hmacSettings.Hmac == null)
                    {
                        throw new InvalidOperationException("Hmac was null");
                    }
                    if(hmacSettings.HmacKey == null)
                    {
                        throw new InvalidOperationException("HmacKey was null");
                    }
                    intuneWinFileStream.Seek(0, SeekOrigin.Begin);
                    // The stream was opened ReadWrite, so the placeholder is overwritten in place
                    // with the 32-byte HMAC.
                    await intuneWinFileStream.WriteAsync(hmacSettings.Hmac, 0, HMAC_KEY_LENGTH).ConfigureAwait(false);

                    return new IntuneWinInfo
                    {
                        IntuneWinFilePath = intuneWinFilePath,
                        HmacKey = Convert.ToBase64String(hmacSettings.HmacKey),
                        Hmac = Convert.ToBase64String(hmacSettings.Hmac),
                        IntuneWinFileSize = new FileInfo(intuneWinFilePath).Length,
                        FileDigest = sha256,
                        FileDigestAlgorithm = "SHA256",
                        UnencryptedContentSize = new FileInfo(zipFile.FullName).Length,
                        FileName = fileName + ".intunewin",
                        Name = fileName + ".intunewin",
                        SetupFile = setupFile,
                        EncryptionKey = Convert.ToBase64String(encryptionKey),
                        InitializationVector = Convert.ToBase64String(initializationVector)
                    };
                }
            }
        }

        /// <summary>
        /// A new random 32-byte key is drawn on every call, so the HMAC differs between runs even
        /// for identical content; it hashes from the stream's current position to its end.
        /// </summary>
        private static async Task<HmacSettings> ComputeHMAC(Stream fileStream)
        {
            byte[] hmacKey = new byte[HMAC_KEY_LENGTH];
            RandomNumberGenerator.Create().GetBytes(hmacKey);
            var hasher = new HMACSHA256(hmacKey);
            return await Task.Run(() => new HmacSettings { Hmac = hasher.ComputeHash(fileStream), HmacKey = hmacKey });
        }

        /// <summary>
        /// The hash runs on the thread pool and is awaited inside the using blocks, so the file and
        /// hasher stay open until it completes.
        /// </summary>
        private static async Task<byte[]> ComputeSHA256(string filePath)
        {
            using (SHA256CryptoServiceProvider hasher = new SHA256CryptoServiceProvider())
            {
                using (FileStream file = File.Open(filePath, FileMode.Open, FileAccess.Read))
                {
                    return await Task.Run(() => hasher.ComputeHash(file));
                }
            }
        }

        /// <summary>
        /// Key and IV are the Base64 strings that Create returns; reading starts at offset 48, past
        /// the HMAC slot and IV.
        /// </summary>
        public static async Task Decrypt(string sourceFile, string encryptionKey, string initializationVector, string targetFile)
        {
            using (var sourceStream = File.Open(sourceFile, FileMode.Open, FileAccess.Read))
            {
                sourceStream.Seek(48, SeekOrigin.Begin);
                using (var targetStream = File.Open(targetFile, FileMode.Create, FileAccess.Write))
                {
                    using (var aes = new AesCryptoServiceProvider())
                    {
                        using (var decryptor = aes.CreateDecryptor(Convert.FromBase64String(encryptionKey), Convert.FromBase64String(initializationVector)))
                        {
                            using (var cryptoStr = new CryptoStream(sourceStream, decryptor, CryptoStreamMode.Read))
                            {
                                await cryptoStr.CopyToAsync(targetStream).ConfigureAwait(false);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Encrypts by reading the source through a CryptoStream with the provider's defaults, CBC
        /// mode and PKCS7 padding, so the padded final block is emitted when the source ends.
        /// </summary>
        private static async Task Encrypt(string sourceFile, Stream intuneWinFileStream, byte[] encryptionKey, byte[] initializationVector)
        {
            using (var sourceStream = File.Open(sourceFile, FileMode.Open, FileAccess.Read))
            {
                using (var aes = new AesCryptoServiceProvider())
                {
                    using (var encryptor = aes.CreateEncryptor(encryptionKey, initializationVector))
                    {
                        using (var cryptoStr = new CryptoStream(sourceStream, encryptor, CryptoStreamMode.Read))
                        {
                            await cryptoStr.CopyToAsync(intuneWinFileStream).ConfigureAwait(false);
                        }
                    }
                }
            }
        }

        public static Task Unzip(string sourceFile, string destinationFolderPath)
        {
            // ExtractToDirectory throws if an extracted file already exists in the destination.
            return Task.Run(() => ZipFile.ExtractToDirectory(sourceFile, destinationFolderPath));
        }

        public static Task ZipFiles(string sourceFolder, string destinationFile)
        {
            // CreateFromDirectory throws if the destination file exists, so any existing file is
            // removed first.
            if (File.Exists(destinationFile))
            {
                File.Delete(destinationFile);
            }
            // includeBaseDirectory is false, so entry paths are relative to sourceFolder rather
            // than including its name.
            return Task.Run(() => ZipFile.CreateFromDirectory(sourceFolder, destinationFile, CompressionLevel.Fastest, false));
        }   
    }
}
