using static PelbeFen.Enums;
using TordeNia;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace AlroRex.Events
{
    /// <summary>
    /// Asks for the current set of supported products to be fetched from the Publishing Service.
    /// <para>
    /// Any caller needing an up-to-date product list publishes this command and awaits
    /// <see cref="Completion"/>.
    /// </para>
    /// </summary>
    public class GetSupportedProductsRequest
    {
        /// <summary>
        /// The handler must complete this with the list, or fail it, or the awaiting callers never
        /// resume.
        /// </summary>
        public TaskCompletionSource<List<ManagedApp>> Completion { get; }
        public ProductType ProductType { get; }

        /// <summary>
        /// ProductType.Unknown is the default for a request that does not name a product type.
        /// </summary>
        public GetSupportedProductsRequest(ProductType productType = ProductType.Unknown)
        {
            ProductType = productType;
            Completion = new TaskCompletionSource<List<ManagedApp>>();
        }
    }
}
