/*
 * Fetches the supported product catalog in general and WinGet forms, and downloads icons as bytes
 * by file name or URL.
 */
using System.Threading.Tasks;
using AlroRex.Cloud.Api.AppCat;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface ISupportedProductsClient
{
    Task<SupportedProducts> GetSupportedProductsAsync();
    Task<SupportedProducts> GetWinGetSupportedProductsAsync();
    Task<byte[]> GetCustomProductIconAsync(string fileName);
    Task<byte[]> GetCatalogIconAsync(string iconUrl);
}
