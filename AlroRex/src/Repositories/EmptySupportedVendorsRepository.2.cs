/*
 * Supplies a vendor lookup that ignores its capability and install-only arguments and returns an
 * already completed task holding a new, empty vendor collection.
 */
using AlroRex.Repositories.Interfaces;
using TordeNia;
using TordeNia.Product;
using System.Threading.Tasks;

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
