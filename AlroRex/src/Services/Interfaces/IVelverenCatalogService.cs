/*
 * Exposes download, extraction, trust and signing-time checks and parsing for a catalog, with the
 * parsed software distribution packages held in SdpForAll.
 */
using System.Threading.Tasks;
using System.Collections.Immutable;
using Microsoft.UpdateServices.Administration;

namespace AlroRex.Services.Interfaces;

public interface IVelverenCatalogService
{
    System.DateTime? SigningTime { get; }
    ImmutableList<SoftwareDistributionPackage> SdpForAll { get; }
    Task DownloadAsync();
    void Extract();
    bool IsTrusted();
    bool SignTimeIsValid();
    Task ParseAsync(System.Threading.CancellationToken cancellationToken);
}
