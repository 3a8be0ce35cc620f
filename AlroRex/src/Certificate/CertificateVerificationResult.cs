using System.Collections.Generic;

namespace AlroRex.Certificate;

/// <summary>
/// Result of certificate validation for binding purposes
/// </summary>
public class CertificateVerificationResult
{
    /// <summary>
    /// Whether the certificate is valid for binding
    /// </summary>
    public bool IsValid { get; set; }

    /// <summary>
    /// List of validation errors
    /// </summary>
    public List<string> Errors { get; set; } = new();
}
