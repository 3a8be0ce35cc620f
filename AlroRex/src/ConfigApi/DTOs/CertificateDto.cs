/*
 * Defines the data shapes exchanged for certificate operations. One type describes a certificate
 * with its store, key and trust details, and a derived type adds a validation outcome. The rest
 * are requests and results for validating, importing a PFX, creating a self-signed certificate and
 * exporting. Requests identify a certificate by thumbprint and store name, and imported or
 * exported content travels as Base64 text.
 */
using System;
using System.Collections.Generic;

namespace AlroRex.ConfigApi.DTOs
{
    public class CertificateDto
    {
        public string Thumbprint { get; set; }
        public string Subject { get; set; }
        public string Issuer { get; set; }
        public DateTime NotBefore { get; set; }
        public DateTime NotAfter { get; set; }
        public string FriendlyName { get; set; }
        public string StoreName { get; set; } // "My", "Root", "TrustedPublisher", etc.
        public bool HasPrivateKey { get; set; }
        public string Usage { get; set; }
        public string PublicKeyInfo { get; set; }
        public bool IsInTrustedPublisher { get; set; }
        public bool IsInRootAuthority { get; set; }
        public bool IsSelfSigned { get; set; }
    }

    // Certificate returned with validation info
    public class CertificateWithValidationDto : CertificateDto
    {
        public bool IsValid { get; set; }
        public bool IsExpiringSoon { get; set; }
        public int DaysUntilExpiration { get; set; }
        /// <summary>
        /// Starts as an empty list so callers can add errors without a null check, and a fresh
        /// instance reports no errors.
        /// </summary>
        public List<string> ValidationErrors { get; set; } = new List<string>();
    }

    public class CertificateRequestDto
    {
        public string Thumbprint { get; set; }
        public string StoreName { get; set; }
    }

    public class CertificateValidationResultDto
    {
        public bool IsValid { get; set; }
        /// <summary>
        /// Also starts as an empty list rather than null.
        /// </summary>
        public List<string> Errors { get; set; } = new List<string>();
    }

    public class CertificateImportRequestDto
    {
        public string PfxFileContent { get; set; } // Base64 encoded PFX file content
        public string Password { get; set; }
        public string FileName { get; set; }
    }

    public class CreateSelfSignedCertificateRequestDto
    {
        public string Subject { get; set; }
        public string FriendlyName { get; set; }
        public int LifetimeInYears { get; set; }
        public int KeyLength { get; set; }
    }

    public class CertificateImportResultDto
    {
        public bool Success { get; set; }
        public string Message { get; set; }
        public string ErrorDetails { get; set; }
        public string ValidationMessage { get; set; }
    }

    public class CertificateExportRequestDto
    {
        public string Thumbprint { get; set; }
        /// <summary>
        /// Typed as the framework's X509ContentType enum, unlike ContentType on the export result,
        /// which holds a MIME type string.
        /// </summary>
        public System.Security.Cryptography.X509Certificates.X509ContentType ContentType { get; set; }
        public string Password { get; set; } // For PFX export
        public string StoreName { get; set; } // Source certificate store name
    }

    public class CertificateExportResultDto
    {
        /// <summary>
        /// Paired with ContentType and FileName so a client can turn the decoded bytes into a file
        /// download.
        /// </summary>
        public string CertificateData { get; set; } // Base64 encoded certificate data
        public string ContentType { get; set; } // MIME type for file download
        public string FileName { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
    }
}
