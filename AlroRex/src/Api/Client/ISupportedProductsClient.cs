/*
 * Contract for fetching the supported products description from the API.
 */
using System.Threading.Tasks;
using AlroRex.Cloud.Api.AppCat;

namespace AlroRex.Api.Client
{
    public interface ISupportedProductsClient
    {
        Task<SupportedProducts> GetSupportedProductsAsync();
    }
}
