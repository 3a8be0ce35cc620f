using AlroRex.Services.Interfaces;
using System.Net.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// The rules of <see cref="ReadOnlyUiSessionAuthorizationFilter"/>: which requests change state
    /// and which UI sessions may not send them.
    /// </summary>
    public static class UiSessionWriteGuard
    {
        /// <summary>POST, PUT, PATCH and DELETE change state; GET, HEAD, OPTIONS and the rest don't.</summary>
        public static bool IsWriteVerb(HttpMethod method)
        {
            return method == HttpMethod.Post
                || method == HttpMethod.Put
                || method == HttpMethod.Delete
                || method?.Method == "PATCH";
        }

        /// <summary>True when the UI session service holds <paramref name="uiSessionId"/> as read-only; no service, no block.</summary>
        public static bool ShouldBlock(IUiSessionService uiSessionService, string uiSessionId)
        {
            return uiSessionService != null && uiSessionService.IsReadOnlySession(uiSessionId);
        }
    }
}
