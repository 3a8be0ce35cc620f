/*
 * Implements ISupportedVendorsRepository by ignoring both arguments and always completing at once
 * with a new, empty SupportedVendorCollection.
 */
using TordeNia;
using System.Threading.Tasks;

namespace MelviLio
{
    public class EmptySupportedVendorsRepository : ISupportedVendorsRepository
    {
        public Task<SupportedVendorCollection> GetSupportedVendors(Product.Capabilities capability, bool acceptIntuneInstallonly)
        {
            return Task.FromResult(new SupportedVendorCollection());
        }
    }
}
