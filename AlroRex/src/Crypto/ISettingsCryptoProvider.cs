/*
 * Declares a string-to-string Encrypt and Decrypt contract for settings values, together with a
 * shared constant sentinel string in SettingsCryptoConstants.
 */
namespace AlroRex.Crypto
{
    public interface ISettingsCryptoProvider
    {
        string Encrypt(string plainText);
        string Decrypt(string encryptedText);
    }

    public static class SettingsCryptoConstants
    {
        public const string SecretSentinel = "\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022\u2022";
    }
}
