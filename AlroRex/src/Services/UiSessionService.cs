using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.ConfigApi.Server;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TallaLin.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    public sealed class UiSessionService : IUiSessionService, IDisposable
    {
        private readonly VelverenLogger _logger;
        private readonly UiSessionHubClient _hubClient;
        private readonly IFeatureManagerService _featureManagerService;
        private readonly object _lock = new object();
        /// <summary>
        /// Each session id appears in at most one of these two lists. Every move between them
        /// removes from one list before adding to the other.
        /// </summary>
        private readonly List<UiSessionInfo> _activeSessions = new List<UiSessionInfo>();

        private readonly List<UiSessionInfo> _observerSessions = new List<UiSessionInfo>();
        private readonly IRegistry _registry;
        private const int SingleSessionMax = 1;
        private const int MultiSessionMax = 5;
        private const int DefaultSessionExpiryMinutes = 30;
        private const string AutoSessionTimeoutRegKey = "AutoSessionTimeout";

        // A session that has been silent for longer than this may be taken over by another session.
        private const int TakeoverIdleThresholdMinutes = 5;

        /// <summary>
        /// Callbacks can overlap with other calls on other threads. All list access therefore goes
        /// through _lock.
        /// </summary>
        private readonly System.Threading.Timer _reaperTimer;

        /// <summary>
        /// Maximum concurrent sessions, resolved live from the <c>remote_ui_multi_session</c> licence
        /// feature so the cap upgrades/downgrades when a new licence file is pushed (no service restart
        /// required). The value is read fresh on every acquire/expiry check. On any enablement-lookup
        /// failure this fails safe to the single-session cap — a licensing fetch error must never
        /// transiently grant multi-session access.
        /// </summary>
        public int MaxSessions
        {
            get
            {
                try
                {
                    // Blocks synchronously on the async lookup on every read. This property is
                    // read several times per acquire and per response, so one call can see
                    // different caps if the licence changes midway.
                    var enablements = _featureManagerService.GetFeatureEnablement()
                        .GetAwaiter()
                        .GetResult();
                    var feature = enablements.FirstOrDefault(f =>
                        string.Equals(f.Name, "remote_ui_multi_session", StringComparison.OrdinalIgnoreCase));
                    // A missing feature entry counts the same as a disabled one, giving a cap of
                    // 1.
                    return feature != null && feature.IsEnabled ? MultiSessionMax : SingleSessionMax;
                }
                catch
                {
                    return SingleSessionMax;
                }
            }
        }

        public UiSessionService(
            ILoggerFactory loggerFactory,
            UiSessionHubClient hubClient,
            IFeatureManagerService featureManagerService,
            IRegistry registry)
        {
            _logger = loggerFactory?.CreateInstance("UiSessionService")
                      ?? throw new ArgumentNullException(nameof(loggerFactory));
            _hubClient = hubClient ?? throw new ArgumentNullException(nameof(hubClient));
            _featureManagerService = featureManagerService ?? throw new ArgumentNullException(nameof(featureManagerService));
            _registry = registry ?? throw new ArgumentNullException(nameof(registry));

            // Reap stale sessions every 60 seconds
            _reaperTimer = new System.Threading.Timer(ReapStaleSessions, null,
                TimeSpan.FromSeconds(60), TimeSpan.FromSeconds(60));
        }

        public UiSessionLockResponse TryAcquire(UiSessionInfo session)
        {
            if (session == null) throw new ArgumentNullException(nameof(session));

            lock (_lock)
            {
                var existing = _activeSessions.FirstOrDefault(s => s.SessionId == session.SessionId);
                if (existing != null)
                {
                    // A repeat acquire by a current holder is treated as a heartbeat and raises no
                    // lock event.
                    existing.LastHeartbeatUtc = DateTime.UtcNow;
                    return BuildResponse(session.SessionId);
                }

                var observer = _observerSessions.FirstOrDefault(s => s.SessionId == session.SessionId);
                if (observer != null)
                {
                    // Update idle timer but do not promote to active
                    observer.LastHeartbeatUtc = DateTime.UtcNow;
                }

                // Supersede any stale entries (active or observer) that belong to the same
                // user on the same machine as the incoming caller.
                SupersedeStaleSessions(session);

                // MaxSessions is read fresh here, so a licence downgrade can put the count above
                // the cap, for example 5 active with a cap of 1. Existing holders are not evicted.
                // New callers are simply refused until the count falls below the cap.
                if (_activeSessions.Count >= MaxSessions)
                {
                    _logger.LogInformation($"UI session denied for {session.UserName} on {session.MachineName} - at capacity ({_activeSessions.Count}/{MaxSessions})");

                    // Add observer entry independently of active slot if not already registered
                    if (observer == null)
                    {
                        // A new observer gets fresh timestamps. An existing observer keeps its
                        // original start time and only had its heartbeat refreshed above.
                        session.SessionStartedUtc = DateTime.UtcNow;
                        session.LastHeartbeatUtc = DateTime.UtcNow;
                        _observerSessions.Add(session);
                    }

                    return BuildResponse(session.SessionId);
                }

                // Promote observer entry to active if it was previously in the observer list
                if (observer != null)
                    _observerSessions.Remove(observer);

                session.SessionStartedUtc = DateTime.UtcNow;
                session.LastHeartbeatUtc = DateTime.UtcNow;
                _activeSessions.Add(session);
                _logger.LogInformation($"UI session acquired by {session.UserName} on {session.MachineName} (SessionId: {session.SessionId}, {_activeSessions.Count}/{MaxSessions})");

                _hubClient.NotifySessionLocked(new UiSessionLockedEvent { Session = CloneSession(session) });
                return BuildResponse(session.SessionId);
            }
        }

        /// <summary>
        /// Remove any pre-existing entries for the same user+machine when a new session arrives,
        /// so the session counts reflect only the sessions that are actually in use.
        /// </summary>
        private void SupersedeStaleSessions(UiSessionInfo session)
        {
            // Active: any other active session for same user+machine is treated as stale.
            var staleActive = _activeSessions
                .Where(s => s.SessionId != session.SessionId
                            && string.Equals(s.MachineName, session.MachineName, StringComparison.OrdinalIgnoreCase)
                            && string.Equals(s.UserName, session.UserName, StringComparison.OrdinalIgnoreCase))
                .ToList();

            foreach (var stale in staleActive)
            {
                // The clone is taken before removal so the release event carries the last known
                // timestamps and idle time.
                var cloned = CloneSession(stale);
                _activeSessions.Remove(stale);
                _logger.LogInformation("UI session superseded on reconnect - stale active session removed for " + stale.UserName + " on " + stale.MachineName + " (old SessionId: " + stale.SessionId + ", new SessionId: " + session.SessionId + ")");

                UiSessionHub.UnmapSession(stale.SessionId);
                _hubClient.NotifySessionReleased(new UiSessionReleasedEvent { PreviousSession = cloned });
            }

            // Observers: drop any prior observer entry for the same user+machine — they will be
            // recreated if the new caller still can't get a read/write slot.
            var staleObservers = _observerSessions
                .Where(s => s.SessionId != session.SessionId
                            && string.Equals(s.MachineName, session.MachineName, StringComparison.OrdinalIgnoreCase)
                            && string.Equals(s.UserName, session.UserName, StringComparison.OrdinalIgnoreCase))
                .ToList();

            foreach (var stale in staleObservers)
            {
                // Removing an observer raises no hub event, unlike removing an active session,
                // since observers never held the lock.
                _observerSessions.Remove(stale);
                UiSessionHub.UnmapSession(stale.SessionId);
                _logger.LogDebug("UI session superseded on reconnect - stale observer removed for " + stale.UserName + " on " + stale.MachineName + " (old SessionId: " + stale.SessionId + ", new SessionId: " + session.SessionId + ")");
            }
        }

        public UiSessionLockResponse Renew(string sessionId)
        {
            lock (_lock)
            {
                var session = _activeSessions.FirstOrDefault(s => s.SessionId == sessionId);
                if (session != null)
                {
                    session.LastHeartbeatUtc = DateTime.UtcNow;
                    _logger.LogDebug("UI session renewed for " + session.UserName + " on " + session.MachineName);
                }
                else
                {
                    // Also update observer heartbeats
                    var observer = _observerSessions.FirstOrDefault(s => s.SessionId == sessionId);
                    if (observer != null) observer.LastHeartbeatUtc = DateTime.UtcNow;
                }

                return BuildResponse(sessionId);
            }
        }

        public bool Release(string sessionId)
        {
            lock (_lock)
            {
                // Remove observer entry if present
                var observer = _observerSessions.FirstOrDefault(s => s.SessionId == sessionId);
                // A session is not expected to appear in both lists, but both are checked so no
                // entry is left behind. Only removing an active slot raises a release event and
                // returns true.
                if (observer != null)
                {
                    _observerSessions.Remove(observer);
                    _logger.LogDebug("Observer session removed for " + observer.UserName + " on " + observer.MachineName);
                }

                var session = _activeSessions.FirstOrDefault(s => s.SessionId == sessionId);
                if (session != null)
                {
                    var cloned = CloneSession(session);
                    _activeSessions.Remove(session);
                    _logger.LogInformation($"UI session released by {session.UserName} on {session.MachineName} (SessionId: {sessionId}, {_activeSessions.Count}/{MaxSessions})");

                    _hubClient.NotifySessionReleased(new UiSessionReleasedEvent { PreviousSession = cloned });

                    return true;
                }

                return false;
            }
        }

        /// <summary>
        /// Demotes the session from the active slot to observer status, preserving the
        /// client's sessionId for subsequent status refresh.
        /// </summary>
        public UiSessionLockResponse Demote(string sessionId)
        {
            // A missing id returns the global status without touching the lock, instead of a
            // response for a specific session.
            if (string.IsNullOrEmpty(sessionId)) return GetStatus();

            lock (_lock)
            {
                var active = _activeSessions.FirstOrDefault(s => s.SessionId == sessionId);
                if (active == null)
                {
                    // Not in the active list - return current state without mutation
                    return BuildResponse(sessionId);
                }

                // Move from Active to Observer - preserve SessionId so client's tracking stays valid
                var cloned = CloneSession(active);
                _activeSessions.Remove(active);
                // The heartbeat is reset on demotion, so the reaper does not expire the new
                // observer straight away for idleness it built up while active.
                active.LastHeartbeatUtc = DateTime.UtcNow;
                // Guards against a duplicate entry if the same session id is somehow already
                // listed as an observer.
                if (!_observerSessions.Any(s => s.SessionId == sessionId))
                    _observerSessions.Add(active); // same instance, just re-classified

                _logger.LogInformation($"UI session demoted to read-only (observer) by {active.UserName} on {active.MachineName} (SessionId: {sessionId}, {_activeSessions.Count}/{MaxSessions})");

                _hubClient.NotifySessionReleased(new UiSessionReleasedEvent { PreviousSession = cloned });

                return BuildResponse(sessionId);
            }
        }

        public UiSessionLockResponse GetStatus()
        {
            lock (_lock)
            {
                return BuildResponse(null);
            }
        }

        public bool IsReadOnlySession(string sessionId)
        {
            // A blank id is read-write. The id lookup here is case-sensitive, unlike
            // IsSessionOwnedByUser.
            if (string.IsNullOrWhiteSpace(sessionId)) return false;
            lock (_lock)
            {
                // If the session holds an active slot, it is read-write
                if (_activeSessions.Any(s => s.SessionId == sessionId)) return false;
                // If the session holds an observer slot, it is read-only regardless of whether
                // other active sessions remain.
                if (_observerSessions.Any(s => s.SessionId == sessionId)) return true;
                // Unknown session - fall back to checking if any active session exists
                return _activeSessions.Count > 0;
            }
        }

        public bool IsSessionOwnedByUser(string sessionId, string userName)
        {
            if (string.IsNullOrWhiteSpace(sessionId) || string.IsNullOrWhiteSpace(userName))
                return false;

            lock (_lock)
            {
                // Session ids are compared ignoring case here, while every other lookup in this
                // class uses exact equality.
                return _activeSessions.Concat(_observerSessions).Any(s =>
                    string.Equals(s.SessionId, sessionId, StringComparison.OrdinalIgnoreCase) &&
                    string.Equals(s.UserName, userName, StringComparison.OrdinalIgnoreCase));
            }
        }

        /// <summary>
        /// Forcefully takes over an active slot when the service is at capacity, evicting the session
        /// <paramref name="sessionIdToEvict"/> or, when none is given, the least recently active session.
        ///
        /// Unless <paramref name="isLocalServerRequest"/> is <c>true</c>, the holder must have been idle
        /// for at least <see cref="TakeoverIdleThresholdMinutes"/> minutes. The evicted session is
        /// demoted to observer.
        /// </summary>
        public UiSessionLockResponse ForceTakeover(UiSessionInfo newSession,
            bool isLocalServerRequest, string sessionIdToEvict = null)
        {
            if (newSession == null) throw new ArgumentNullException(nameof(newSession));

            lock (_lock)
            {
                // Below capacity, no one is evicted and no idle check applies, so this behaves
                // like a plain acquire that also raises the lock event.
                if (_activeSessions.Count >= MaxSessions)
                {
                    // Use the specific victim entry (by SessionId) when provided, otherwise the
                    // session with the oldest heartbeat.
                    UiSessionInfo toEvict = string.IsNullOrEmpty(sessionIdToEvict)
                        ? _activeSessions.OrderBy(s => s.LastHeartbeatUtc).First()
                        : _activeSessions.FirstOrDefault(s => s.SessionId == sessionIdToEvict);
                    if (toEvict == null)
                    {
                        _logger.LogWarning("UI session takeover failed - session " + sessionIdToEvict + " not found");
                        return BuildResponse(newSession.SessionId);
                    }

                    var idleDuration = DateTime.UtcNow - toEvict.LastHeartbeatUtc;

                    // Remote callers may only evict a holder silent for 5 minutes or more. A
                    // holder idle 4.9 minutes is refused, while one idle 5.0 minutes may be
                    // evicted. Local server requests skip this check and are only logged.
                    if (!isLocalServerRequest && idleDuration.TotalMinutes < TakeoverIdleThresholdMinutes)
                    {
                        _logger.LogWarning($"UI session takeover denied - session {toEvict.SessionId} idle only {idleDuration.TotalMinutes:F0} min (threshold: {TakeoverIdleThresholdMinutes} min)");
                        return BuildResponse(newSession.SessionId);
                    }

                    if (isLocalServerRequest && idleDuration.TotalMinutes < TakeoverIdleThresholdMinutes)
                    {
                        _logger.LogInformation($"UI session takeover idle threshold bypassed - request from server machine {newSession.MachineName} (holder idle {idleDuration.TotalMinutes:F0} min)");
                    }

                    var cloned = CloneSession(toEvict);
                    _activeSessions.Remove(toEvict);

                    // Demote the evicted session to observer so subsequent status refresh
                    // still resolves to a known session record.
                    if (toEvict.SessionId != newSession.SessionId)
                    {
                        toEvict.LastHeartbeatUtc = DateTime.UtcNow;
                        if (!_observerSessions.Any(s => s.SessionId == toEvict.SessionId))
                            _observerSessions.Add(toEvict);
                    }

                    _logger.LogInformation("UI session forcefully evicted " + toEvict.UserName + " on " + toEvict.MachineName + " by " + newSession.UserName + " on " + newSession.MachineName);
                    _logger.LogEvent(
                        "UI session forcefully taken over. Evicted: " + toEvict.UserName + " on " + toEvict.MachineName + " (SessionId: " + toEvict.SessionId + "). New holder: " + newSession.UserName + " on " + newSession.MachineName + " (SessionId: " + newSession.SessionId + ").",
                        System.Diagnostics.EventLogEntryType.Warning,
                        new Microsoft.Extensions.Logging.EventId(3011, "UiSessionForceTakeover"));

                    _hubClient.NotifySessionTakenOver(new UiSessionTakenOverEvent
                    {
                        PreviousSession = cloned,
                        NewSession = CloneSession(newSession)
                    });
                }

                // Also remove any other stale entries for the same user+machine,
                // independent of _activeSessions.Count.
                SupersedeStaleSessions(newSession);

                // If the incoming session was previously registered as an observer, promote it to active
                var observer = _observerSessions.FirstOrDefault(s => s.SessionId == newSession.SessionId);
                if (observer != null)
                {
                    _observerSessions.Remove(observer);
                    _logger.LogDebug("Observer entry promoted to read/write on takeover for " + observer.UserName + " on " + observer.MachineName + " (SessionId: " + observer.SessionId + ")");
                }

                newSession.SessionStartedUtc = DateTime.UtcNow;
                newSession.LastHeartbeatUtc = DateTime.UtcNow;
                _activeSessions.RemoveAll(s => s.SessionId == newSession.SessionId);
                _activeSessions.Add(newSession);
                _logger.LogInformation($"UI session acquired via takeover by {newSession.UserName} on {newSession.MachineName} ({_activeSessions.Count}/{MaxSessions})");

                _hubClient.NotifySessionLocked(new UiSessionLockedEvent { Session = CloneSession(newSession) });
                return BuildResponse(newSession.SessionId);
            }
        }

        /// <summary>
        /// Events and responses only ever receive copies, so callers cannot change the live entries
        /// outside the lock. IdleDuration is computed at clone time and is not updated afterwards.
        /// </summary>
        private static UiSessionInfo CloneSession(UiSessionInfo session)
        {
            return new UiSessionInfo
            {
                UserName = session.UserName,
                MachineName = session.MachineName,
                SessionStartedUtc = session.SessionStartedUtc,
                LastHeartbeatUtc = session.LastHeartbeatUtc,
                SessionId = session.SessionId,
                IdleDuration = DateTime.UtcNow - session.LastHeartbeatUtc
            };
        }

        private UiSessionLockResponse BuildResponse(string requestingSessionId)
        {
            var activeSessions = _activeSessions.Select(CloneSession).ToList();
            var observerSessions = _observerSessions.Select(s =>
            {
                var clone = CloneSession(s);
                // Observer copies are flagged read-only here only. The stored entries keep
                // whatever flag they arrived with.
                clone.IsReadOnly = true;
                return clone;
            }).ToList();

            // Return idle duration for oldest active session
            TimeSpan? idleDuration = null;
            if (_activeSessions.Count > 0)
            {
                var oldest = _activeSessions.OrderBy(s => s.LastHeartbeatUtc).First();
                idleDuration = DateTime.UtcNow - oldest.LastHeartbeatUtc;
            }

            return new UiSessionLockResponse
            {
                IsActiveSession = requestingSessionId != null && _activeSessions.Any(s => s.SessionId == requestingSessionId),
                IsAtCapacity = _activeSessions.Count >= MaxSessions,
                ActiveSessions = activeSessions,
                ObserverSessions = observerSessions,
                ActiveSessionCount = _activeSessions.Count,
                MaxSessions = MaxSessions,
                IdleDuration = idleDuration
            };
        }

        private int GetSessionExpiryMinutes()
        {
            try
            {
                var value = _registry.GetRegistryValueOrDefault(
                    AutoSessionTimeoutRegKey,
                    DefaultSessionExpiryMinutes.ToString(),
                    RegistryBaseKey.LocalMachine
                );

                // Zero, negative or non-numeric registry values fall back to the default. A value
                // of "0" gives 30 minutes, not immediate expiry.
                if (int.TryParse(value, out int minutes) && minutes > 0)
                    return minutes;
            }
            catch
            {
            }

            return DefaultSessionExpiryMinutes;
        }

        /// <summary>
        /// Runs on a timer thread every 60 seconds. Expiry is read before taking the lock, so a
        /// registry lookup never runs while the session lists are held. A session is stale when its
        /// silence is strictly longer than the expiry. With the default of 30 minutes, a heartbeat
        /// 30 minutes and 1 second old is reaped, but one exactly 30 minutes old is not.
        /// </summary>
        private void ReapStaleSessions(object state)
        {
            var expiryMinutes = GetSessionExpiryMinutes();
            var expiry = TimeSpan.FromMinutes(expiryMinutes);
            var now = DateTime.UtcNow;

            lock (_lock)
            {
                // Reap stale observers first - they are lowest priority and freeing them
                // before reaping actives ensures capacity is available for promotion.
                var staleObservers = _observerSessions
                    .Where(s => now - s.LastHeartbeatUtc > expiry)
                    .ToList();

                foreach (var stale in staleObservers)
                {
                    _observerSessions.Remove(stale);
                    _logger.LogDebug("Stale observer reaped: " + stale.UserName + " on " + stale.MachineName);
                }

                // Active sessions are reaped only while at least one observer is still waiting
                // after the observer sweep. With no observers left, an idle holder keeps its slot
                // however long it has been silent.
                if (_observerSessions.Count == 0) return;

                var staleActives = _activeSessions
                    .Where(s => now - s.LastHeartbeatUtc > expiry)
                    .ToList();

                foreach (var stale in staleActives)
                {
                    _activeSessions.Remove(stale);
                    _logger.LogInformation($"Stale session reaped: {stale.UserName} on {stale.MachineName} (idle {(now - stale.LastHeartbeatUtc).TotalMinutes:F0} min, SessionId: {stale.SessionId})");
                    UiSessionHub.UnmapSession(stale.SessionId);
                    _hubClient.NotifySessionReleased(new UiSessionReleasedEvent { PreviousSession = CloneSession(stale) });
                }
            }
        }

        public void Dispose()
        {
            // Stops future reaper runs. A callback already in progress may still finish after this
            // returns.
            _reaperTimer?.Dispose();
        }
    }
}
