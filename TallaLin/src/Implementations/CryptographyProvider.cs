/*
 * Computes a SHA-1 hash of a file's bytes, read through a read-only stream, and returns it
 * Base64-encoded; a 20-byte hash becomes a 28-character string.
 */
using TallaLin.Interfaces;
using System;
using System.IO;
using System.Security.Cryptography;

namespace TallaLin.Implementations
{
    public class CryptographyProvider : ICryptographyProvider
    {
        public string GetDigest(string filename)
        {
            using (SHA1CryptoServiceProvider sha = new SHA1CryptoServiceProvider())
            {
                using (FileStream stream = new FileStream(filename, FileMode.Open, FileAccess.Read))
                    return Convert.ToBase64String(sha.ComputeHash(stream));
            }
        }
    }
}
