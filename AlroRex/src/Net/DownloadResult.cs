/*
 * Carries the outcome of one download as plain settable properties. A new instance already reads
 * as a successful online fetch with status 200, so any code reporting a failure must overwrite
 * Cause, IsSuccessful and HttpStatusCode itself.
 */
namespace AlroRex.Net
{
    public class DownloadResult
    {
        public enum FileOrigin
        {
            Local,
            Online
        }

        public enum Causes
        {
            DigestsMismatch,
            DownloadFailed,
            LocalFileMissing,
            Success,
            PayloadSize,

            Other
        }

        public Causes Cause { get; set; } = Causes.Success;

        public FileOrigin ContentSource { get; set; } = FileOrigin.Online;
        public string ErrorMessage { get; set; } = string.Empty;

        public bool IsRedirected { get; set; }

        public bool IsSuccessful { get; set; } = true;

        public int HttpStatusCode { get; set; } = 200;

        public string LocalContentPath { get; set; } = string.Empty;

        public string RedirectedURL { get; set; } = string.Empty;

        public long Size { get; set; }

        /// <summary>
        /// Gives only the cause and origin, for example "Success - Online" for a default instance.
        /// </summary>
        public override string ToString()
        {
            return $"{Cause} - {ContentSource}";
        }

        /// <summary>
        /// Nothing in this class ties this flag to DecompressionAlgorithm or CompressedSize; each
        /// is set on its own.
        /// </summary>
        public bool WasDecompressed { get; set; }

        public string DecompressionAlgorithm { get; set; } = string.Empty;
        public long CompressedSize { get; set; }
    }
}
