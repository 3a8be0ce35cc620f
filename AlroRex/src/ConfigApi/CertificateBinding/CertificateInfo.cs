/*
 * Holds a snapshot of one store certificate, filled in by GetAvailableCertificates, with date
 * helpers and queries over the attached X509Certificate2. The date properties compare against the
 * local clock on every read. The key-usage, self-signed and SAN queries fall back to an empty
 * list, a Subject/Issuer comparison or partial results when no certificate object is attached or
 * reading it throws.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography.X509Certificates;

namespace AlroRex.ConfigApi.CertificateBinding;

public class CertificateInfo
{
    public string Thumbprint { get; set; }
    public string FriendlyName { get; set; }
    public string Subject { get; set; }
    public string Issuer { get; set; }
    public DateTime NotBefore { get; set; }
    public DateTime NotAfter { get; set; }
    public bool HasPrivateKey { get; set; }
    public bool IsValid { get; set; }
    public string? ValidationMessage { get; set; }
    public X509Certificate2? X509Certificate { get; set; }

    /// <summary>
    /// Uses Subject when FriendlyName is null or empty, and shows only the date part of NotAfter.
    /// </summary>
    public string DisplayName => $"{(string.IsNullOrEmpty(this.FriendlyName) ? this.Subject : this.FriendlyName)} (Expires: {this.NotAfter:yyyy-MM-dd})";
    public bool IsExpired => DateTime.Now > this.NotAfter;
    public bool IsNotYetValid => DateTime.Now < this.NotBefore;
    /// <summary>
    /// TimeSpan.Days truncates toward zero: 1.9 days left gives 1, half a day past expiry gives 0,
    /// and the value turns negative only once a full day has passed.
    /// </summary>
    public int DaysUntilExpiration => (this.NotAfter - DateTime.Now).Days;

    /// <summary>
    /// Gets the Enhanced Key Usage information from the certificate
    /// </summary>
    public List<EnhancedKeyUsageInfo>? GetEnhancedKeyUsages()
    {
        // With no certificate object there are no usages, so every Has...Usage check returns
        // false.
        if (this.X509Certificate == null) return new List<EnhancedKeyUsageInfo>();
        try
        {
            foreach (var extension in this.X509Certificate.Extensions)
            {
                if (extension is X509EnhancedKeyUsageExtension ekuExtension)
                {
                    // Only the first EKU extension found is read.
                    return ekuExtension.EnhancedKeyUsages
                        .Cast<System.Security.Cryptography.Oid>()
                        .Select(oid => new EnhancedKeyUsageInfo
                        {
                            Oid = oid.Value,
                            FriendlyName = oid.FriendlyName
                        })
                        .ToList();
                }
            }
            // null means the certificate has no EKU extension, unlike the empty list returned for
            // a missing certificate or a read failure.
            return null;
        }
        catch { return new List<EnhancedKeyUsageInfo>(); }
    }

    /// <summary>
    /// Checks if the certificate has a specific Enhanced Key Usage
    /// </summary>
    public bool HasEnhancedKeyUsage(string oid)
    {
        var ekus = this.GetEnhancedKeyUsages();
        // A missing EKU extension is treated as allowing every usage, so such a certificate
        // reports true for the server, client and code-signing checks alike.
        if (ekus == null) return true;
        // OIDs are compared as exact dotted strings.
        return ekus.Any(u => u.Oid == oid);
    }

    /// <summary>
    /// Checks if the certificate has Server Authentication usage
    /// </summary>
    public bool HasServerAuthenticationUsage() => this.HasEnhancedKeyUsage("1.3.6.1.5.5.7.3.1");

    /// <summary>
    /// Checks if the certificate has Client Authentication usage
    /// </summary>
    public bool HasClientAuthenticationUsage() => this.HasEnhancedKeyUsage("1.3.6.1.5.5.7.3.2");

    /// <summary>
    /// Checks if the certificate has Code Signing usage
    /// </summary>
    public bool HasCodeSigningUsage() => this.HasEnhancedKeyUsage("1.3.6.1.5.5.7.3.3");

    /// <summary>
    /// Checks if the certificate is self-signed (Subject == Issuer)
    /// </summary>
    public bool IsSelfSigned()
    {
        if (this.X509Certificate == null) return string.Equals(this.Subject, this.Issuer, StringComparison.OrdinalIgnoreCase);
        try
        {
            using var chain = new X509Chain();
            // Revocation is not checked, and Build's return value is ignored; only the number of
            // chain elements is read.
            chain.ChainPolicy.RevocationMode = X509RevocationMode.NoCheck;
            chain.ChainPolicy.VerificationFlags = X509VerificationFlags.AllowUnknownCertificateAuthority;
            chain.Build(this.X509Certificate);
            // One element means the builder found no issuer certificate beyond this one.
            return chain.ChainElements.Count == 1;
        }
        catch { return string.Equals(this.Subject, this.Issuer, StringComparison.OrdinalIgnoreCase); }
    }

    /// <summary>
    /// Formats each SAN extension on multiple lines and splits on line breaks and commas; each
    /// token containing 'DNS Name=' yields the trimmed text after it, so 'DNS Name=a.example.com,
    /// DNS Name=b.example.com' gives both names.
    /// </summary>
    public List<string> GetSubjectAlternativeDnsNames()
    {
        var result = new List<string>();
        if (this.X509Certificate == null) return result;
        try
        {
            foreach (X509Extension ext in this.X509Certificate.Extensions)
            {
                if (ext.Oid?.Value != "2.5.29.17")
                    continue;

                var formatted = ext.Format(true);
                var tokens = formatted.Split(new[] { '\r', '\n', ',' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var token in tokens)
                {
                    var trimmed = token.Trim();
                    var idx = trimmed.IndexOf("DNS Name=", StringComparison.OrdinalIgnoreCase);
                    if (idx >= 0)
                    {
                        var value = trimmed.Substring(idx + "DNS Name=".Length).Trim();
                        if (!string.IsNullOrEmpty(value))
                            result.Add(value);
                    }
                }
            }
        }
        catch { }
        // An exception partway through parsing is swallowed, leaving whatever names were collected
        // before it.
        return result;
    }
}

public class EnhancedKeyUsageInfo
{
    public string Oid { get; set; }
    public string FriendlyName { get; set; }

    /// <summary>
    /// Produces text such as 'Server Authentication (1.3.6.1.5.5.7.3.1)', or the OID alone when
    /// FriendlyName is null or empty.
    /// </summary>
    public override string ToString()
    {
        if (!string.IsNullOrEmpty(this.FriendlyName))
            return this.FriendlyName + " (" + this.Oid + ")";
        return this.Oid;
    }
}
