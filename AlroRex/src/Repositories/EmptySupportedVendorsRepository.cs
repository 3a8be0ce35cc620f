/*
 * Supplies a vendors repository that ignores both arguments and always returns an
 * already-completed task holding a new, empty SupportedVendorCollection.
 */
using System.Threading.Tasks;
using AlroRex.Repositories.Interfaces;
using TordeNia;
using static TordeNia.Product;

namespace AlroRex.Repositories
{
    public class EmptySupportedVendorsRepository : ISupportedVendorsRepository
    {
        public Task<SupportedVendorCollection> GetSupportedVendors(Capabilities capability, bool acceptIntuneInstallonly)
        {
            return Task.FromResult(new SupportedVendorCollection());
        }
    }
}
