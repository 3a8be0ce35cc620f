using System.Security.Cryptography.X509Certificates;

namespace AlroRex
{
    /// <summary>
    /// The single checks that <see cref="CertificateValidationManager"/> combines into one verdict.
    /// </summary>
    public interface ICertificateValidationService
    {
        bool IsCNApproved(X509Certificate2 cert, out string error);

        bool IsChainValid(X509Chain chain, X509Certificate2 cert, CertificateValidationManager.SecurityLevel level, out string error);

        bool IsIssuerApproved(X509Chain chain, out string error);

        bool IsWithinValidityPeriod(X509Certificate2 cert, out string error);

        string GetCNFromCertificate(X509Certificate2 cert);
    }
}
