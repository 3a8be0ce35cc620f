using System;
using System.Security.Cryptography;
using System.Text;

namespace AlroRex.ConfigApi
{
    /// <summary>
    /// Turns user and machine names into SHA-256 hashes (64 lower-case hex characters) before they
    /// go into a usage report. Null or empty text gives an empty string.
    /// </summary>
    public static class UsageObfuscation
    {
        public static string Obfuscate(string value)
        {
            if (string.IsNullOrEmpty(value))
                return string.Empty;

            using (var sha256 = SHA256.Create())
            {
                return BitConverter.ToString(sha256.ComputeHash(Encoding.UTF8.GetBytes(value)))
                    .Replace("-", "")
                    .ToLower();
            }
        }
    }
}
