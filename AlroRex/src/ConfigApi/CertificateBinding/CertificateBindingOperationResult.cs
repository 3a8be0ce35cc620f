/*
 * Carries the outcome of a bind or unbind: a result code, a message and optional exception
 * details. Success is derived from the code and counts both Success and AlreadyBound, so a caller
 * that must tell them apart has to read Result.
 */
namespace AlroRex.ConfigApi.CertificateBinding;

public class CertificateBindingOperationResult
{
    public CertificateBindingResult Result { get; set; }
    public string Message { get; set; }
    public string? ErrorDetails { get; set; }
    public bool Success => this.Result == CertificateBindingResult.Success || this.Result == CertificateBindingResult.AlreadyBound;

    /// <summary>
    /// The default message is worded for binding; UnbindCertificate passes its own text.
    /// </summary>
    public static CertificateBindingOperationResult SuccessResult(string message = "Certificate bound successfully")
    {
        return new CertificateBindingOperationResult
        {
            Result = CertificateBindingResult.Success,
            Message = message
        };
    }

    public static CertificateBindingOperationResult FailureResult(CertificateBindingResult result, string message, string? errorDetails = null)
    {
        return new CertificateBindingOperationResult
        {
            Result = result,
            Message = message,
            ErrorDetails = errorDetails
        };
    }
}
