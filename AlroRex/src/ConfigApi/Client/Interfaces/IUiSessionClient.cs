/*
 * Controls the UI session lock. A session acquires it, then renews, demotes or releases it by
 * session id. Another session can take it over, optionally naming the session to evict.
 */
using AlroRex.ConfigApi.DTOs;

namespace AlroRex.ConfigApi.Client.Interfaces;

using System.Threading.Tasks;

public interface IUiSessionClient
{
    Task<UiSessionLockResponse> GetStatusAsync();
    Task<UiSessionLockResponse> AcquireAsync(UiSessionInfo session);
    Task<UiSessionLockResponse> RenewAsync(string sessionId);
    Task<bool> ReleaseAsync(string sessionId);
    Task<UiSessionLockResponse> DemoteAsync(string sessionId);
    Task<UiSessionLockResponse> TakeoverAsync(UiSessionInfo session, string sessionIdToEvict = null);
}
