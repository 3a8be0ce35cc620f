namespace AlroRex.ConfigApi.CertificateBinding
{
    /// <summary>
    /// Represents the result of a certificate binding operation.
    /// </summary>
    public enum CertificateBindingResult
    {
        /// <summary>Operation completed successfully.</summary>
        Success,

        /// <summary>Certificate is already bound to the port.</summary>
        AlreadyBound,

        /// <summary>Certificate is not valid for SSL/TLS.</summary>
        InvalidCertificate,

        /// <summary>Certificate was not found.</summary>
        CertificateNotFound,

        /// <summary>Certificate binding operation failed.</summary>
        BindingFailed,

        /// <summary>User cancelled the certificate selection dialog.</summary>
        UserCancelled,

        /// <summary>Failed to remove certificate binding.</summary>
        UnbindFailed,

        /// <summary>Failed to create URL reservation for HTTPS port.</summary>
        PortInUse,

        /// <summary>Insufficient permissions to modify certificate bindings.</summary>
        InsufficientPermissions
    }
}
