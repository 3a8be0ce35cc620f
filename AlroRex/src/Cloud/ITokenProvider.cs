/*
 * Supplies authentication headers for two kinds of user token, with a settable base URL and
 * customer id.
 */
using System.Net.Http.Headers;
using System.Threading.Tasks;

namespace AlroRex.Cloud
{
    public interface ITokenProvider
    {
        string BaseUrl { get; set; }
        string CustomerId { get; set; }

        Task<AuthenticationHeaderValue> GetUserAccessTokenHeaderAsync();
        Task<AuthenticationHeaderValue> GetUserAadTokenHeaderAsync();
    }
}
