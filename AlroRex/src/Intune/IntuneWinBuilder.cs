/*
 * Packages a source folder into an .intunewin file. The folder is zipped to an intermediate file,
 * the zip is hashed with SHA-256, and the zip is AES-encrypted into the output. The output holds a
 * 32-byte HMAC-SHA256 slot, then the IV, then the ciphertext. The HMAC is computed over the IV and
 * ciphertext with a freshly generated key, then written back into the leading slot. The returned
 * IntuneWinInfo holds the key, IV, HMAC key, HMAC, digest and sizes, Base64-encoded where they are
 * bytes. Decrypt needs that key and IV to recover the zip.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Security.Cryptography;
using System.Threading.Tasks;
using TordeNia.Intune;
using CylaTra;

namespace AlroRex.Intune
{
    public static class IntuneWinBuilder
    {
        /// <summary>
        /// 32 bytes is both the length of the HMAC key generated in ComputeHMAC and the size of an
        /// HMAC-SHA256 digest.
        /// </summary>
        public const int HMAC_KEY_LENGTH = 32;
        /// <summary>
        /// Generates a random AES key and IV for each package. The caller must keep EncryptionKey
        /// and InitializationVector from the returned info, because they are needed to decrypt.
        /// </summary>
        public static async Task<IntuneWinInfo> Create(string sourceFolder, string setupFile, string outputFolder)
        {
            var generator = new AesCryptoServiceProvider();

            generator.GenerateKey();
            generator.GenerateIV();

            var wininfo = await  Create(sourceFolder, setupFile, outputFolder, generator.Key, generator.IV).ConfigureAwait(false);

            return wininfo;
        }

        public static async Task<IntuneWinInfo> Create(string sourceFolder, string setupFile, string outputFolder, byte[] encryptionKey, byte[] initializationVector)
        {
            // zipFile supplies the path for the intermediate zip and is disposed when packaging
            // finishes or throws.
            using(var zipFile = new DisposableFile())
            {
                // ZipFiles first deletes any file already at that path, because
                // ZipFile.CreateFromDirectory throws when its destination exists.
                await ZipFiles(sourceFolder, zipFile.FullName).ConfigureAwait(false);

                // The digest covers the unencrypted zip, not the .intunewin output.
                var sha256 = Convert.ToBase64String(await ComputeSHA256(zipFile.FullName).ConfigureAwait(false));
                var setupFileInfo = new FileInfo(setupFile);
                // Use the same name as the original source file
                var fileName = Path.GetFileNameWithoutExtension(setupFileInfo.Name);

                // The name comes from the setup file without its extension, so "setup.exe" gives
                // "setup.intunewin". FileMode.Create overwrites an existing file with that name.
                var intuneWinFilePath = Path.Combine(outputFolder, fileName + ".intunewin");
                using (var intuneWinFileStream = new FileStream(intuneWinFilePath, FileMode.Create, FileAccess.ReadWrite))
                {
                    // Reserve space for the hmac to write later
                    await intuneWinFileStream.WriteAsync(new byte[32], 0, 32).ConfigureAwait(false);

                    // Write IV
                    await intuneWinFileStream.WriteAsync(initializationVector, 0, initializationVector.Length).ConfigureAwait(false);

                    // Start writing encrypted content from here after the hmac and iv

                    await Encrypt(zipFile.FullName, intuneWinFileStream, encryptionKey, initializationVector).ConfigureAwait(false);

                    // Compute the Encrypted content HMAC
                    intuneWinFileStream.Seek(32, SeekOrigin.Begin);
                    // The stream sits at offset 32, so the HMAC covers the IV and the ciphertext
                    // but not the placeholder bytes it will later replace.
                    var hmacSettings = await ComputeHMAC(intuneWinFileStream).ConfigureAwait(false);

                    if (hmacSettings.Hmac == null)
                        throw new InvalidOperationException("Hmac was null");

                    if (hmacSettings.HmacKey == null)
                        throw new InvalidOperationException("HmacKey was null");

                    // Go back and write the hmac
                    intuneWinFileStream.Seek(0, SeekOrigin.Begin);
                    // Writes exactly 32 bytes, the HMAC-SHA256 length, over the zero placeholder
                    // at the start of the file.
                    await intuneWinFileStream.WriteAsync(hmacSettings.Hmac, 0, 32).ConfigureAwait(false);
                    // UnencryptedContentSize is the zip's length. IntuneWinFileSize includes the
                    // 32-byte HMAC and the IV ahead of the ciphertext.
                    var info = new IntuneWinInfo
                    {
                        IntuneWinFilePath = intuneWinFilePath,
                        HmacKey = Convert.ToBase64String(hmacSettings.HmacKey),
                        Hmac = Convert.ToBase64String(hmacSettings.Hmac),
                        IntuneWinFileSize = new FileInfo(intuneWinFilePath).Length,
                        FileDigest = sha256,
                        FileDigestAlgorithm = nameof(SHA256),
                        UnencryptedContentSize = new FileInfo(zipFile.FullName).Length,
                        FileName = fileName + ".intunewin",
                        Name = fileName + ".intunewin",
                        SetupFile = setupFile,
                        EncryptionKey = Convert.ToBase64String(encryptionKey),
                        InitializationVector = Convert.ToBase64String(initializationVector),
                    };

                    return info;
                }
            }
        }

        /// <summary>
        /// Draws a new random 32-byte key on every call. It hashes the stream from its current
        /// position to the end, so the caller must position the stream first.
        /// </summary>
        private static async Task<HmacSettings> ComputeHMAC(Stream fileStream)
        {
            var hmacKey = new byte[32];
            RandomNumberGenerator.Create().GetBytes(hmacKey);

            var hasher = new HMACSHA256(hmacKey);
            var settings = await Task.Run(() => new HmacSettings
            {
                Hmac = hasher.ComputeHash(fileStream),
                HmacKey = hmacKey
            }).ConfigureAwait(false);

            return settings;
        }

        /// <summary>
        /// Hashes the whole file on a thread-pool thread and returns the raw 32-byte digest; the
        /// caller Base64-encodes it.
        /// </summary>
        private static async Task<byte[]> ComputeSHA256(string filePath)
        {
            using (var hasher = new SHA256CryptoServiceProvider())
            {
                using (var file = File.Open(filePath, FileMode.Open, FileAccess.Read))
                {
                    return await Task.Run(() => hasher.ComputeHash(file));
                }
            }
        }

        /// <summary>
        /// Expects the Base64 key and IV that Create returns. Seeking to 48 skips the 32-byte HMAC
        /// and the 16-byte AES IV, so decryption starts at the first ciphertext byte. The IV is
        /// taken from the argument, not read from the file.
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
                            using (CryptoStream cryptoStr = new CryptoStream(sourceStream, decryptor, CryptoStreamMode.Read))
                            {
                                await cryptoStr.CopyToAsync(targetStream).ConfigureAwait(false);
                                return;
                            }
                        }
                    }
                }
            }
        }
        
        /// <summary>
        /// Reads the plaintext through a CryptoStream in read mode, so the stream yields ciphertext
        /// directly. With the provider's default CBC mode and PKCS7 padding, the output is rounded
        /// up to a whole 16-byte block and always adds padding. For example, a 100-byte zip becomes
        /// 112 bytes and a 32-byte zip becomes 48 bytes.
        /// </summary>
        private static async Task Encrypt(string sourceFile, Stream intuneWinFileStream, byte[] encryptionKey, byte[] initializationVector)
        {
            using (var sourceStream = File.Open(sourceFile, FileMode.Open, FileAccess.Read))
            {
                using (var aes = new AesCryptoServiceProvider())
                {
                    using (var encryptor = aes.CreateEncryptor(encryptionKey, initializationVector))
                    {
                        using (CryptoStream cryptoStr = new CryptoStream(sourceStream, encryptor, CryptoStreamMode.Read))
                        {
                            await cryptoStr.CopyToAsync(intuneWinFileStream).ConfigureAwait(false);
                            return;
                        }
                    }
                }
            }
        }

        /// <summary>
        /// ExtractToDirectory in this overload throws when a file being extracted already exists in
        /// the destination.
        /// </summary>
        public static Task Unzip(string sourceFile, string destinationFolderPath)
        {
            return Task.Run(() => ZipFile.ExtractToDirectory(sourceFile, destinationFolderPath));
        }

        public static Task ZipFiles(string sourceFolder, string destinationFile)
        {
            if (File.Exists(destinationFile))
            {
                File.Delete(destinationFile);
            }

            // includeBaseDirectory is false, so entry paths are relative to the source folder and
            // its own name is not included.
            return Task.Run(() => ZipFile.CreateFromDirectory(sourceFolder, destinationFile, CompressionLevel.Fastest, false));
        }
    }
}
