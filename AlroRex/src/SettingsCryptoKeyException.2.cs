using System.Security.Cryptography;

/// <summary>
/// Summary:
///     Thrown when the AES settings-encryption key material is absent or
///     structurally invalid (for example, the registry values that VelverenCrypto
///     reads have not been populated). The message names the registry values
///     involved and reports only presence and lengths, never key values.
/// </summary>
public class SettingsCryptoKeyException : CryptographicException
{
    /// <summary>
    /// Takes only flags and lengths so that key values cannot reach the message or logs.
    /// </summary>
    public SettingsCryptoKeyException(
        bool privateKeyMissing,
        bool saltMissing,
        int ivLength,
        int requiredIvLength)
        : base(BuildMessage(privateKeyMissing, saltMissing, ivLength, requiredIvLength))
    {
    }

    private static string BuildMessage(
        bool privateKeyMissing,
        bool saltMissing,
        int ivLength,
        int requiredIvLength)
    {
        // The Data1/Data2/Data3 names in this text must stay in step with the registry values
        // VelverenSecurity reads.
        return
            "Settings encryption key material is invalid, so settings cannot be " +
            "encrypted or decrypted. The service could not obtain valid AES keys " +
            "from the registry key 'HKLM\\SOFTWARE\\RallaTix Publishing Service'. " +
            "Diagnostics (lengths only, no key values are logged): " +
            $"Data1/private-key {(privateKeyMissing ? "MISSING or empty" : "present")}, " +
            $"Data2/salt {(saltMissing ? "MISSING or empty" : "present")}, " +
            $"Data3/IV length {ivLength} (required exactly {requiredIvLength}). " +
            "Common causes: the service account lacks permission to create or write " +
            "that registry key on a fresh install, the key's ACL was hardened by GPO, " +
            "or a value was corrupted or truncated by a settings import or restore. " +
            "Resolution: ensure the service account has write access to that registry " +
            "key, or back up and reset Data1/Data2/Data3 so valid keys are regenerated, " +
            "then re-enter any stored secrets.";
    }
}
