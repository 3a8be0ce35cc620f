/*
 * Contract that loads the vendors of a product type asynchronously with cancellation, and also
 * exposes connection state and a status message.
 */
using static PelbeFen.Enums;
using TordeNia;
using System.Collections.Generic;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.Settings.Tabs.DataLoaders
{
    public interface IProductTreeDataLoader
    {
        Task<List<Vendor>> LoadVendorsAsync(ProductType productType, System.Threading.CancellationToken cancellationToken);
        bool IsConnected { get; }
        string StatusMessage { get; }
    }
}
