/*
 * Pairs a certificate with the name of the store it came from, using "My" when the given store
 * name is null, empty or whitespace.
 */
using System.Security.Cryptography.X509Certificates;

namespace AlroRex.Certificate;

public class InstalledCertificate
{
    public string StoreName { get; } = string.Empty;

    public InstalledCertificate(string storeName, X509Certificate2 certificate)
    {
        this.StoreName = string.IsNullOrWhiteSpace(storeName) ? "My" : storeName;
        this.Certificate = certificate;
    }
    public X509Certificate2 Certificate { get; }
}
