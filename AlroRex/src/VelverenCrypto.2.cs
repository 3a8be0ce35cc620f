using TallaLin.Interfaces;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using AlroRex;
using AlroRex.Crypto;
using velveren.Logger;
using velveren.Logger.Extensions;

/// <summary>
/// Symmetric cipher for stored settings. Key material comes either from the constructor strings or,
/// when those are null, from the registry on every call, so registry changes take effect without
/// rebuilding the instance.
/// </summary>
public class VelverenCrypto : ISettingsCryptoProvider
{
    // AES CBC requires a 16-character IV.
    private const int RequiredIvLengthChars = 16;

    private readonly IRegistry _registryProvider;
    private readonly Encoding _textEncoding;
    private readonly VelverenLogger _logger;
    private string? _privateKey;
    private string? _saltKey;
    private string? _ivKey;

    public VelverenCrypto(IRegistry registryProvider) : this(registryProvider, false, null)
    {
    }

    public VelverenCrypto(IRegistry registryProvider, VelverenLogger logger) : this(registryProvider, false, logger)
    {
    }

    public VelverenCrypto(IRegistry registryProvider, bool throwOnInvalidUtf8, VelverenLogger? logger = null)
    {
        this._registryProvider = registryProvider;
        // With throwOnInvalidUtf8 set, Decrypt throws on invalid byte sequences instead of
        // substituting replacement characters; Encrypt always uses plain UTF-8 regardless.
        _textEncoding = throwOnInvalidUtf8
            ? new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true)
            : Encoding.UTF8;
        this._logger = logger;
    }

    public VelverenCrypto(string privateKey, string saltKey, string ivKey) : this(privateKey, saltKey, ivKey, false, null)
    {
    }

    public VelverenCrypto(string privateKey, string saltKey, string ivKey, VelverenLogger logger) : this(privateKey, saltKey, ivKey, false, logger)
    {
    }

    /// <summary>
    /// A null argument here falls back to the registry lookup, but an empty string does not and
    /// fails ValidateKeyMaterial instead.
    /// </summary>
    public VelverenCrypto(string privateKey, string saltKey, string ivKey, bool throwOnInvalidUtf8, VelverenLogger? logger = null)
    {
        this._privateKey = privateKey;
        this._saltKey = saltKey;
        this._ivKey = ivKey;
        _textEncoding = throwOnInvalidUtf8
            ? new UTF8Encoding(encoderShouldEmitUTF8Identifier: false, throwOnInvalidBytes: true)
            : Encoding.UTF8;
        this._logger = logger;
    }

    public string Decrypt(string encryptedText)
    {
        // Null and empty are passed through as empty without touching the key material, so they
        // never raise SettingsCryptoKeyException.
        if (string.IsNullOrEmpty(encryptedText))
        {
            return string.Empty;
        }

        try
        {
            // Runs inside the try so a missing key is logged and rethrown like any other failure.
            ValidateKeyMaterial();

            byte[] toEncryptedArray = Convert.FromBase64String(encryptedText);
            // PBKDF2 with the default iteration count yields 32 bytes, giving AES-256. Salt and IV
            // are taken as ASCII, so non-ASCII characters change the bytes and must match what
            // Encrypt used.
            byte[] privateKeyBytes = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey)).GetBytes(256 / 8);

            // Padding is None because Encrypt pads with zeros; the trailing zeros are stripped
            // after decoding instead of by the cipher. Input whose length is not a multiple of 16
            // bytes fails here.
            using (AesCryptoServiceProvider rDel = new AesCryptoServiceProvider
            {
                Mode = CipherMode.CBC,
                Padding = PaddingMode.None
            })
            {
                ICryptoTransform cTransform = rDel.CreateDecryptor(privateKeyBytes, Encoding.ASCII.GetBytes(IvKey));

                // The result of the decryption is written in a MemoryStream.
                using (MemoryStream msDecrypt = new MemoryStream(toEncryptedArray))
                {
                    using (CryptoStream csDecrypt = new CryptoStream(msDecrypt, cTransform, CryptoStreamMode.Read))
                    {
                        // Ciphertext length bounds the plaintext length, since no padding is
                        // removed.
                        byte[] fromEncryptedBytes = new byte[toEncryptedArray.Length];
                        // Reads until the stream is exhausted, since a single Read may return
                        // fewer bytes; numBytes limits the decode to what was actually produced.
                        int numBytes = 0;
                        int read;
                        while ((read = csDecrypt.Read(fromEncryptedBytes, numBytes, fromEncryptedBytes.Length - numBytes)) > 0)
                        {
                            numBytes += read;
                        }
                        msDecrypt.Close();  //Implicit with the "using" keyword.
                        csDecrypt.Close();  //Implicit with the "using" keyword.

                        // Removes the zero padding. A plaintext that itself ends in '\0'
                        // characters loses them on the round trip.
                        return _textEncoding.GetString(fromEncryptedBytes, 0, numBytes).TrimEnd('\0');
                    }
                }
            }
        }
        catch (Exception ex)
        {
            _logger?.LogError($"An error occurred while decrypting settings: {ex.Message}");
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

            // Plaintext is always UTF-8 here; Decrypt must decode with a compatible encoding.
            byte[] toEncryptArray = UTF8Encoding.UTF8.GetBytes(plainText);
            // Must derive the same key as Decrypt: same password, same ASCII salt, same 32-byte
            // length.
            byte[] privateKeyBytes = new Rfc2898DeriveBytes(PrivateKey, Encoding.ASCII.GetBytes(SaltKey)).GetBytes(256 / 8);

            // Zero padding rounds up to the next 16-byte block, e.g. a 20-byte plaintext becomes
            // 32 bytes of ciphertext, or 44 base64 characters.
            using (AesCryptoServiceProvider rDel = new AesCryptoServiceProvider
            {
                Mode = CipherMode.CBC,
                Padding = PaddingMode.Zeros
            })
            {
                // The IV is fixed per key set, so equal plaintexts always produce equal
                // ciphertexts.
                ICryptoTransform cTransform = rDel.CreateEncryptor(privateKeyBytes, Encoding.ASCII.GetBytes(IvKey));

                // The result of the encryption is written in a MemoryStream.
                byte[] fromPlainBytes;

                using (MemoryStream msEncrypt = new MemoryStream())
                {
                    using (CryptoStream csEncrypt = new CryptoStream(msEncrypt, cTransform, CryptoStreamMode.Write))
                    {
                        csEncrypt.Write(toEncryptArray, 0, toEncryptArray.Length);
                        // Must flush before ToArray, otherwise the final padded block is not in
                        // the stream yet.
                        csEncrypt.FlushFinalBlock();
                        fromPlainBytes = msEncrypt.ToArray();
                        csEncrypt.Close();  //Implicit with the "using" keyword.
                    }
                    msEncrypt.Close();  //Implicit with the "using" keyword.
                }
                // Convert the result to a base64.
                return Convert.ToBase64String(fromPlainBytes);
            }
        }
        catch (Exception ex)
        {
            _logger?.LogError($"An error occurred while encrypting settings: {ex.Message}");
            throw;
        }
    }

    /// <summary>
    /// Guards against attempting AES CBC encryption/decryption with an absent
    /// private key or salt, or an IV that is not exactly 16 characters long.
    /// Only the presence of the key/salt and the IV length are reported; the
    /// key material itself is never included.
    /// </summary>
    private void ValidateKeyMaterial()
    {
        string privateKey = PrivateKey;
        string saltKey = SaltKey;
        string ivKey = IvKey;

        bool privateKeyMissing = string.IsNullOrEmpty(privateKey);
        bool saltMissing = string.IsNullOrEmpty(saltKey);
        // A null IV counts as length 0, so it is reported as a length mismatch rather than as
        // missing.
        int ivLength = ivKey?.Length ?? 0;

        // The IV is counted in characters but used as ASCII bytes, so 16 characters gives the
        // 16-byte AES block size only for ASCII text.
        if (privateKeyMissing || saltMissing || ivLength != RequiredIvLengthChars)
        {
            throw new SettingsCryptoKeyException(
                privateKeyMissing: privateKeyMissing,
                saltMissing: saltMissing,
                ivLength: ivLength,
                requiredIvLength: RequiredIvLengthChars);
        }
    }

    /// <summary>
    /// Summary:
    ///     Get the private key used for encrypting and decrypting sensitive settings
    /// </summary>
    private string PrivateKey => _privateKey ?? VelverenSecurity.GetPrivateKey(_registryProvider, false);

    /// <summary>
    /// Summary:
    ///     Get the salt key used for encrypting and decrypting sensitive settings
    /// </summary>
    private string SaltKey => _saltKey ?? VelverenSecurity.GetSalt(_registryProvider, false);

    /// <summary>
    /// Summary:
    ///     Get the initialization key used for encrypting and decrypting sensitive settings
    /// </summary>
    private string IvKey => _ivKey ?? VelverenSecurity.GetIvKey(_registryProvider, false);


}
