/*
 * Builds a CvePatchCollection asynchronously from a CSV file path, an immutable list of package
 * DTOs and the supported vendors.
 */
using AlroRex.CVE;
using TordeNia;
using TordeNia.Dtos;
using System.Collections.Generic;
using System.Collections.Immutable;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces
{
    public interface ICvePatchService
    {
        Task<CvePatchCollection> GetPatches(
            string csvFilePath, 
            ImmutableList<PackageDto> sdpList, 
            List<Vendor> supportedVendors);

    }
}
