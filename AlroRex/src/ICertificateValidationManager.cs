namespace AlroRex
{
    /// <summary>
    /// Validates server certificates (pinning) and Authenticode signatures of downloaded files.
    /// </summary>
    public interface ICertificateValidationManager
    {
        void ConfigureCertPinning();

        bool ValidateFileSignature(string filePath);
    }
}
