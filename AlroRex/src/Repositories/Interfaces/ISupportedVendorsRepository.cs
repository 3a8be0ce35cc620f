/*
 * Declares a single asynchronous lookup of supported vendors, filtered by a Product.Capabilities
 * value and an Intune install-only flag.
 */
using TordeNia;
using static TordeNia.Product;
using System.Threading.Tasks;

namespace AlroRex.Repositories.Interfaces
{
	 public interface ISupportedVendorsRepository
	 {
		  Task<SupportedVendorCollection> GetSupportedVendors(Capabilities capability, bool acceptIntuneInstallonly);
	 }
}
