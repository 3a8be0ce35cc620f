namespace TordeNia.Intune
{
    /// <summary>
    /// Holds the encryption details, digest and file sizes of a packaged .intunewin file, along
    /// with its path and setup file.
    /// </summary>
    public class IntuneWinInfo
    {
        public string EncryptionKey { get; set; }
        public string FileDigest { get; set; }
        public string FileDigestAlgorithm { get; set; } = "SHA256";
        public string FileName { get; set; }
        public string Hmac { get; set; }
        public string HmacKey { get; set; }
        public string InitializationVector { get; set; }
        public string IntuneWinFilePath { get; set; }
        public long IntuneWinFileSize { get; set; }
        public string Name { get; set; }
        /// <summary>
        /// Read-only, so every instance reports the same profile name.
        /// </summary>
        public string ProfileIdentifier { get; } = "ProfileVersion1";
        public string SetupFile { get; set; }
        public long UnencryptedContentSize { get; set; }
    }
}
