/*
 * Declares an API client contract whose only member is a settable base URL.
 */
namespace AlroRex.OpenAPIs.Interfaces
{
    public interface IApiClient
    {
        string BaseUrl { get; set; }
    }
}
