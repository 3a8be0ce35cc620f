using System.Security.Cryptography;

/// <summary>
/// Thrown when the AES/UTF-8 key material used to encrypt or decrypt settings is missing or invalid
/// (e.g. a null Data1/Data2/Data3, or an IV that is not exactly the required length), so we fail
/// fast with an actionable message.
/// </summary>
public class SettingsCryptoKeyException : CryptographicException
{
    /// <summary>
    /// Derives from CryptographicException so existing crypto catch blocks still catch it. Only
    /// presence flags and a length are passed in.
    /// </summary>
    public SettingsCryptoKeyException(bool privateKeyMissing, bool saltMissing, int ivLength, int requiredIvLength)
        : base(BuildMessage(privateKeyMissing, saltMissing, ivLength, requiredIvLength))
    { }

    /// <summary>
    /// Built from flags and the IV length only, so key values cannot reach logs through this
    /// message.
    /// </summary>
    private static string BuildMessage(bool privateKeyMissing, bool saltMissing, int ivLength, int requiredIvLength)
    {
        return "Settings encryption key material is invalid, so settings cannot be encrypted or decrypted. " +
               "The service could not obtain valid AES keys from the registry key 'HKLM\\SOFTWARE\\RallaTix Publishing Service'. " +
               "Diagnostics (lengths only, no key values are logged): " +
               "Data1/private-key " + (privateKeyMissing ? "MISSING or empty" : "present") + ", " +
               "Data2/salt " + (saltMissing ? "MISSING or empty" : "present") + ", " +
               $"Data3/IV length {ivLength} (required exactly {requiredIvLength}). " +
               "Common causes: the service account lacks permission to create or write that registry key on a fresh install, " +
               "the key's ACL was hardened by GPO, or a value was corrupted or truncated by a settings import or restore. " +
               "Resolution: ensure the service account has write access to that registry key, or back up and reset " +
               "Data1/Data2/Data3 so valid keys are regenerated, then re-enter any stored secrets.";
    }
}
