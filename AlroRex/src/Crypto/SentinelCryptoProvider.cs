/*
 * Both methods return empty for null or empty input and a fixed mask string otherwise, so the
 * output never depends on the input and cannot be turned back into it.
 */
namespace AlroRex.Crypto
{
    public class SentinelCryptoProvider : ISettingsCryptoProvider
    {
        public string Encrypt(string plainText)
        {
            if (string.IsNullOrEmpty(plainText))
                return string.Empty;
            return "••••••••••••••••••••••••••••••••";
        }

        public string Decrypt(string encryptedText)
        {
            if (string.IsNullOrEmpty(encryptedText))
                return string.Empty;
            return "••••••••••••••••••••••••••••••••";
        }
    }
}
