using AlroRex.ConfigApi.DTOs;
using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Service interface for managing UI session locks per tenant.
/// Enforces single-writer, multi-reader access to settings.
/// </summary>
public interface IUiSessionService
{
    /// <summary>
    /// Attempts to acquire the write (UI) lock for a tenant.
    /// First caller wins and becomes authoritative UI.
    /// </summary>
    UiSessionLockResponse TryAcquire(UiSessionInfo session);

    /// <summary>
    /// Renews the last-seen timestamp for the current write session to prevent timeout.
    /// </summary>
    UiSessionLockResponse Renew(string sessionId);

    /// <summary>
    /// Releases the write lock for a tenant if held by the specified session.
    /// </summary>
    Boolean Release(string sessionId);

    /// <summary>
    /// Demotes a write session to read-only, clears the write lock.
    /// </summary>
    UiSessionLockResponse Demote(string sessionId);

    /// <summary>
    /// Gets the current UI session status for a tenant.
    /// </summary>
    UiSessionLockResponse GetStatus();

    /// <summary>
    /// Force takeover UI lock for a tenant for UI or client/local api requests.
    /// Client/Local API requests don't take over a UI session; rather they remove the write
    /// lock from the UI session.
    /// </summary>
    UiSessionLockResponse ForceTakeover(UiSessionInfo newSession, Boolean isLocalServerRequest, String sessionIdToEvict = null);

    /// <summary>
    /// Checks if a session is read-only (reconnected) and should auto-prompt for takeover.
    /// </summary>
    Boolean IsReadOnlySession(string sessionId);

    /// <summary>
    /// Checks if the specified session belongs to the specified user.
    /// </summary>
    Boolean IsSessionOwnedByUser(string sessionId, string userName);
}
