using AlroRex.ConfigApi.DTOs;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces
{
    /// <summary>Certificate Client interface</summary>
    public interface ICertificateClient
    {
        /// <summary>Retrieves all available certificates</summary>
        Task<List<CertificateDto>> GetAllCertificatesAsync();

        /// <summary>Retrieves certificates marked for code signing</summary>
        Task<List<CertificateDto>> GetCodeSigningCertificatesAsync();

        /// <summary>Retrieves a certificate by its thumbprint</summary>
        Task<CertificateDto?> GetCertificateAsync(string thumbprint, string? storeName = null);

        /// <summary>Retrieves a certificate with comprehensive validation including PKI chain trust</summary>
        Task<CertificateWithValidationDto?> GetCertificateWithValidationAsync(string thumbprint, string? storeName = null);

        /// <summary>Retrieves the WSUS code signing certificate with validation</summary>
        Task<CertificateWithValidationDto?> GetWsusCodeSigningCertificateAsync();

        /// <summary>Validates a certificate for trust and code signing capability</summary>
        Task<CertificateValidationResultDto?> ValidateCertificateAsync(string thumbprint, string? storeName = null);

        /// <summary>Imports a certificate into the WSUS store</summary>
        Task<CertificateImportResultDto> ImportCertificateIntoWsusAsync(string pfxFileContent, string password, string fileName);

        /// <summary>Creates a new self-signed code signing certificate</summary>
        Task<CertificateImportResultDto> CreateSelfSignedCertificateAsync(string subject, string friendlyName, int lifetimeInYears, int keyLength);

        /// <summary>Creates and imports a default self-signed certificate for WSUS code signing</summary>
        Task<CertificateImportResultDto> CreateDefaultWsusCertificateAsync();

        /// <summary>Exports a certificate from the WSUS store</summary>
        Task<CertificateExportResultDto> ExportCertificateAsync(CertificateExportRequestDto request);

    }
}
