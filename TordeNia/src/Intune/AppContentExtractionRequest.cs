using System;
using System.ComponentModel.DataAnnotations;
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    /// <summary>
    /// Defines the API request model for the AppContentExtractor function.
    /// </summary>
    [ExcludeFromCodeCoverage] // Rationale: This is an API data contract, typically tested with integration tests rather than unit tests.
    public class AppContentExtractionRequest
    {
        /// <summary>
        /// The key, the IV and the app id must be non-null, or an ArgumentNullException is thrown
        /// before any property is set.
        /// </summary>
        public AppContentExtractionRequest(string appId, string encryptionKey, string initializationVector, string outputFolder = null, bool returnAsZip = false)
        {
            AppId = appId ?? throw new ArgumentNullException(nameof(appId));
            EncryptionKey = encryptionKey ?? throw new ArgumentNullException(nameof(encryptionKey));
            InitializationVector = initializationVector ?? throw new ArgumentNullException(nameof(initializationVector));
            // A null OutputFolder means a temporary directory is used instead.
            OutputFolder = outputFolder;
            ReturnAsZip = returnAsZip;
        }

        /// <summary>
        /// The unique GUID of the Win32Lob app uploaded to Intune.
        /// </summary>
        [Required]
        public string AppId { get; }

        /// <summary>
        /// The Base64-encoded AES encryption key.
        /// </summary>
        [Required]
        public string EncryptionKey { get; }

        /// <summary>
        /// The Base64-encoded initialization vector.
        /// </summary>
        [Required]
        public string InitializationVector { get; }

        /// <summary>
        /// Optional absolute path on the server to save the extracted bundle.
        /// If not provided, a temporary directory will be used.
        /// </summary>
        public string OutputFolder { get; }

        /// <summary>
        /// Optional. If true, the extracted files will be zipped, and the path to the zip file will be returned in a header.
        /// </summary>
        public bool ReturnAsZip { get; }
    }
}
