/*
 * Encrypts and decrypts settings strings with AES in CBC mode, using a 32-byte key derived by
 * Rfc2898DeriveBytes from a private key and an ASCII salt, plus a 16-character ASCII IV. Key
 * material comes from the constructor arguments or, for any field left null, from VelverenSecurity
 * on each property access. Encrypt and Decrypt both return an empty string for null or empty
 * input, check the key material before doing any work, and log then rethrow any failure. Encrypt
 * zero-pads the data and Base64-encodes it, and Decrypt reverses that and trims the trailing NULs.
 */
using TallaLin.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

/// <summary>
/// Provides VELVEREN Service encryption and decryption
/// </summary>
public class VelverenCrypto : AlroRex.Crypto.ISettingsCryptoProvider
{
    /// <summary>
    /// Read only by the key properties when the matching explicit field is null; the string-key
    /// constructors leave it unset.
    /// </summary>
    private readonly IRegistry _registryProvider;
    private readonly Encoding _textEncoding;
    private readonly VelverenLogger _logger;

    public VelverenCrypto(IRegistry registryProvider) : this(registryProvider, throwOnInvalidUtf8: false, logger: null) { }

    public VelverenCrypto(IRegistry registryProvider, VelverenLogger logger) : this(registryProvider, throwOnInvalidUtf8: false, logger) { }

    public VelverenCrypto(IRegistry registryProvider, bool throwOnInvalidUtf8, VelverenLogger logger = null)
    {
        _registryProvider = registryProvider;
        // The strict encoding makes Decrypt throw on invalid UTF-8 bytes instead of substituting
        // replacement characters; Encrypt always encodes with Encoding.UTF8 regardless.
        _textEncoding = throwOnInvalidUtf8 ? new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true) : Encoding.UTF8;
        _logger = logger;
    }

    /// <summary>
    /// constructor with explicit key material for Encrypt and Decrypt
    /// </summary>
    public VelverenCrypto(string privateKey, string saltKey, string ivKey) : this(privateKey, saltKey, ivKey, throwOnInvalidUtf8: false, logger: null) { }

    public VelverenCrypto(string privateKey, string saltKey, string ivKey, VelverenLogger logger) : this(privateKey, saltKey, ivKey, throwOnInvalidUtf8: false, logger) { }

    public VelverenCrypto(string privateKey, string saltKey, string ivKey, bool throwOnInvalidUtf8, VelverenLogger logger = null)
    {
        // An empty string is kept as given and rejected by ValidateKeyMaterial; only a null
        // argument makes the matching property fall back to VelverenSecurity.
        _privateKey = privateKey;
        _saltKey = saltKey;
        _ivKey = ivKey;
        _textEncoding = throwOnInvalidUtf8 ? new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true) : Encoding.UTF8;
        _logger = logger;
    }

    public string Decrypt(string encryptedText)
    {
        // Empty input returns before key validation, so "" round-trips even when no usable keys
        // exist.
        if (string.IsNullOrEmpty(encryptedText))
        {
            return string.Empty;
        }

        try
        {
            // Inside the try, so a SettingsCryptoKeyException is also logged before being
            // rethrown.
            ValidateKeyMaterial();

            var encryptedBlob = Convert.FromBase64String(encryptedText);

            // Same password, salt and default iteration count as Encrypt, so both derive the
            // identical 32-byte AES-256 key.
            var rfc2898DeriveBytes = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey));
            var encryptedBytes = rfc2898DeriveBytes.GetBytes(32);

            var provider = new AesCryptoServiceProvider
            {
                Mode = CipherMode.CBC,
                Padding = PaddingMode.None
            };
            // With no padding, the zero bytes Encrypt appended come back as plaintext and are
            // removed at the TrimEnd below; a blob whose length is not a multiple of 16 fails in
            // the transform.
            using (provider)
            {
                var decryptor = provider.CreateDecryptor(encryptedBytes, Encoding.ASCII.GetBytes(IvKey));

                using (var memoryStream = new MemoryStream(encryptedBlob))
                using (var cryptoStream = new CryptoStream(memoryStream, decryptor, CryptoStreamMode.Read))
                {
                    // Without padding the plaintext cannot be longer than the ciphertext, so this
                    // buffer is large enough; the loop is needed because Read may return fewer
                    // bytes than requested.
                    var plainText = new byte[encryptedBlob.Length];
                    var decryptedByteCount = 0;
                    int bytesRead;
                    while ((bytesRead = cryptoStream.Read(plainText, decryptedByteCount, plainText.Length - decryptedByteCount)) > 0)
                    {
                        decryptedByteCount += bytesRead;
                    }

                    memoryStream.Close();
                    cryptoStream.Close();

                    // Example: "hello" (5 bytes) encrypts to one 16-byte block, decrypts to
                    // "hello" plus 11 zero bytes, and the trim gives back "hello". Any NULs that
                    // ended the original text are stripped as well.
                    return _textEncoding.GetString(plainText, 0, decryptedByteCount).TrimEnd("\0".ToCharArray());
                }
            }
        }
        catch (Exception ex)
        {
            // Only the message is logged; the bare throw keeps the original stack trace for the
            // caller.
            _logger?.LogError("An error occurred while decrypting settings: " + ex.Message);
            throw;
        }
    }

    public string Encrypt(string plainText)
    {
        if (string.IsNullOrEmpty(plainText))
        {
            return string.Empty;
        }

        try
        {
            ValidateKeyMaterial();

            var plainTextBytes = Encoding.UTF8.GetBytes(plainText);

            var rfc2898DeriveBytes = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey));
            var encryptedBytes = rfc2898DeriveBytes.GetBytes(32);

            var provider = new AesCryptoServiceProvider
            {
                Mode = CipherMode.CBC,
                Padding = PaddingMode.Zeros
            };
            using (provider)
            {
                var encryptor = provider.CreateEncryptor(encryptedBytes, Encoding.ASCII.GetBytes(IvKey));

                byte[] encryptedByteArray;

                using (var memoryStream = new MemoryStream())
                {
                    using (var cryptoStream = new CryptoStream(memoryStream, encryptor, CryptoStreamMode.Write))
                    {
                        cryptoStream.Write(plainTextBytes, 0, plainTextBytes.Length);
                        // Must run before ToArray, or the final padded block would still sit in
                        // the transform and be missing from the output.
                        cryptoStream.FlushFinalBlock();
                        encryptedByteArray = memoryStream.ToArray();
                        cryptoStream.Close();
                    }
                    memoryStream.Close();
                }

                return Convert.ToBase64String(encryptedByteArray);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogError("An error occurred while encrypting settings: " + ex.Message);
            throw;
        }
    }

    /// <summary>
    /// Validates that the AES/UTF-8 key material (Data1/Data2/Data3) is usable as real keys
    /// before we try to encrypt or decrypt anything. Throws a SettingsCryptoKeyException
    /// (reporting at most the *lengths* of the values, never the values themselves) if the
    /// private key or salt is missing, or the IV isn't exactly 16 characters.
    /// </summary>
    private void ValidateKeyMaterial()
    {
        var privateKey = PrivateKey;
        var saltKey = SaltKey;
        var ivKey = IvKey;

        var privateKeyMissing = string.IsNullOrEmpty(privateKey);
        var saltMissing = string.IsNullOrEmpty(saltKey);
        var ivLength = ivKey?.Length ?? 0;

        // The IV is checked in characters; ASCII encoding yields one byte per character, so 16
        // characters give the 16-byte AES IV.
        if (privateKeyMissing || saltMissing || ivLength != RequiredIvLengthChars)
        {
            throw new SettingsCryptoKeyException(privateKeyMissing, saltMissing, ivLength, RequiredIvLengthChars);
        }
    }

    #region Private Key/Salt/IV

    private const int RequiredIvLengthChars = 16;

    private string _privateKey;

    private string PrivateKey
    {
        get
        {
            if (_privateKey != null)
            {
                return _privateKey;
            }

            // The result is not cached, so every access calls VelverenSecurity again with refresh
            // false.
            return AlroRex.VelverenSecurity.GetPrivateKey(_registryProvider, refresh: false);
        }
    }

    private string _saltKey;

    private string SaltKey
    {
        get
        {
            if (_saltKey != null)
            {
                return _saltKey;
            }

            return AlroRex.VelverenSecurity.GetSalt(_registryProvider, refresh: false);
        }
    }

    private string _ivKey;

    private string IvKey
    {
        get
        {
            if (_ivKey != null)
            {
                return _ivKey;
            }

            return AlroRex.VelverenSecurity.GetIvKey(_registryProvider, refresh: false);
        }
    }

    #endregion Private Key/Salt/IV
}
