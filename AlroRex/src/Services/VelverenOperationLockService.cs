using System;
using System.Globalization;
using System.Threading;
using AlroRex.ConfigApi.Client;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using static PelbeFen.Enums;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Single in-memory holder that reaps a lock abandoned without a heartbeat.
    /// </summary>
    public sealed class VelverenOperationLockService : IVelverenOperationLockService, IDisposable
    {
        /// <summary>
        /// Seconds without a heartbeat after which the holder is treated as crashed and the
        /// lock is released automatically.
        /// </summary>
        public const int LockExpirySeconds = 90;

        /// <summary>
        /// Heartbeat interval the desktop app is expected to use while an operation is active.
        /// Must stay comfortably inside <see cref="LockExpirySeconds"/> to tolerate one missed beat.
        /// </summary>
        public const int RecommendedHeartbeatSeconds = 30;

        /// <summary>
        /// How often the background reaper checks for an abandoned lock.
        /// </summary>
        private const int ReaperIntervalSeconds = 30;

        private readonly VelverenLogger _logger;
        private readonly WorkerSyncHubClient _hubClient;
        /// <summary>
        /// Injectable clock so expiry can be exercised without waiting; defaults to
        /// DateTime.UtcNow.
        /// </summary>
        private readonly Func<DateTime> _utcNow;
        private readonly Timer _reaperTimer;

        /// <summary>The current holder, or <c>null</c> when nothing is held.</summary>
        private Holder _holder;

        private bool _disposed;
        private readonly object _lock = new object();

        public VelverenOperationLockService(ILoggerFactory loggerFactory, WorkerSyncHubClient hubClient, Func<DateTime> utcNowProvider = null)
        {
            _logger = loggerFactory?.CreateInstance("VelverenOperationLockService") ?? throw new ArgumentNullException(nameof(loggerFactory));
            _hubClient = hubClient ?? throw new ArgumentNullException(nameof(hubClient));
            _utcNow = utcNowProvider ?? (() => DateTime.UtcNow);

            // First reap runs one interval after construction, so an abandoned lock can live up to
            // about LockExpirySeconds + ReaperIntervalSeconds (90 + 30 = 120 s) if nobody calls
            // in.
            _reaperTimer = new Timer(ReapExpiredHolder, null, TimeSpan.FromSeconds(ReaperIntervalSeconds), TimeSpan.FromSeconds(ReaperIntervalSeconds));
        }

        /// <inheritdoc />
        public OperationLockAcquireResponseDto TryAcquire(OperationLockKind kind, string holderDescription, string sessionId)
        {
            // Stays null on the denied path, so the finally block publishes only when the lock was
            // actually taken.
            OperationLockStateDto publishedState = null;
            try
            {
                lock (_lock)
                {
                    // Expiry is checked first so a lapsed holder cannot block a new acquirer until
                    // the reaper runs; that expiry alone is not broadcast here.
                    ReleaseIfExpired();

                    if (_holder != null)
                    {
                        _logger?.LogInformation(
                            $"Operation lock denied to '{holderDescription}' ({kind}) - held by '{_holder.Description}' ({_holder.Kind}) since {_holder.AcquiredAtUtc:u}.");

                        return new OperationLockAcquireResponseDto
                        {
                            Status = OperationLockStatus.DeniedBusy,
                            LockToken = null,
                            CurrentState = BuildState()
                        };
                    }

                    var now = _utcNow();
                    _holder = new Holder
                    {
                        Token = Guid.NewGuid(),
                        Kind = kind,
                        Description = holderDescription,
                        SessionId = sessionId,
                        AcquiredAtUtc = now,
                        LastHeartbeatUtc = now
                    };

                    _logger?.LogInformation($"Operation lock acquired by '{holderDescription}' ({kind}).");

                    var response = new OperationLockAcquireResponseDto
                    {
                        Status = OperationLockStatus.Acquired,
                        LockToken = _holder.Token.ToString(),
                        CurrentState = BuildState()
                    };
                    publishedState = response.CurrentState;
                    return response;
                }
            }
            finally
            {
                // Broadcast happens outside the monitor so a slow or failing hub call never holds
                // up other lock callers.
                PublishStateChanged(publishedState);
            }
        }

        /// <inheritdoc />
        public bool Heartbeat(Guid lockToken)
        {
            OperationLockStateDto publishedState = null;
            try
            {
                lock (_lock)
                {
                    if (ReleaseIfExpired())
                    {
                        // The lock had already lapsed before the beat arrived; report that as a
                        // miss so the caller knows it lost the lock rather than being renewed silently.
                        publishedState = BuildState();
                        return false;
                    }

                    // A stale or foreign token is a plain miss and changes nothing, so nothing is
                    // published.
                    if (_holder == null || _holder.Token != lockToken)
                    {
                        return false;
                    }

                    _holder.LastHeartbeatUtc = _utcNow();
                    return true;
                }
            }
            finally
            {
                PublishStateChanged(publishedState);
            }
        }

        /// <inheritdoc />
        public bool Release(Guid lockToken)
        {
            OperationLockStateDto publishedState;
            lock (_lock)
            {
                // Only the current token frees the lock; releasing twice or after expiry returns
                // false.
                if (_holder == null || _holder.Token != lockToken)
                {
                    return false;
                }

                _logger?.LogInformation($"Operation lock released by '{_holder.Description}' ({_holder.Kind}).");
                _holder = null;
                publishedState = BuildState();
            }

            PublishStateChanged(publishedState);
            return true;
        }

        /// <inheritdoc />
        public OperationLockStateDto GetState()
        {
            OperationLockStateDto publishedState = null;
            OperationLockStateDto result;
            lock (_lock)
            {
                // Reading state also enforces expiry, and a lapse found here is broadcast like any
                // other change.
                if (ReleaseIfExpired())
                {
                    publishedState = BuildState();
                }

                result = BuildState();
            }

            PublishStateChanged(publishedState);
            return result;
        }

        /// <summary>
        /// Background check: releases a lock whose holder stopped heartbeating.
        /// </summary>
        private void ReapExpiredHolder(object state)
        {
            OperationLockStateDto publishedState = null;
            lock (_lock)
            {
                // Checked under the monitor so a callback that fired just before Dispose does no
                // work afterwards.
                if (_disposed)
                {
                    return;
                }

                if (ReleaseIfExpired())
                {
                    publishedState = BuildState();
                }
            }

            PublishStateChanged(publishedState);
        }

        /// <summary>
        /// Must be called with <see cref="_lock"/> held. Returns true when the holder had lapsed.
        /// </summary>
        private bool ReleaseIfExpired()
        {
            if (_holder == null)
            {
                return false;
            }

            // Measured from the last heartbeat, not acquisition; at exactly 90 s of silence the
            // lock is released.
            var silence = _utcNow() - _holder.LastHeartbeatUtc;
            if (silence < TimeSpan.FromSeconds(LockExpirySeconds))
            {
                return false;
            }

            _logger?.LogWarning(
                $"Operation lock held by '{_holder.Description}' ({_holder.Kind}) expired after {silence.TotalSeconds:F0}s without a heartbeat and was released automatically.");
            _holder = null;
            return true;
        }

        /// <summary>
        /// Must be called with <see cref="_lock"/> held.
        /// </summary>
        private OperationLockStateDto BuildState()
        {
            if (_holder == null)
            {
                return new OperationLockStateDto { IsHeld = false };
            }

            return new OperationLockStateDto
            {
                IsHeld = true,
                Kind = _holder.Kind,
                HolderDescription = _holder.Description,
                SessionId = _holder.SessionId,
                AcquiredAtUtcIso = ToIsoUtc(_holder.AcquiredAtUtc),
                LastHeartbeatUtcIso = ToIsoUtc(_holder.LastHeartbeatUtc)
            };
        }

        private static string ToIsoUtc(DateTime value)
        {
            // Stored values come from the clock as UTC but may carry Unspecified kind; forcing Utc
            // makes the "o" format end in Z.
            return DateTime.SpecifyKind(value, DateTimeKind.Utc).ToString("o", CultureInfo.InvariantCulture);
        }

        /// <summary>
        /// Pushes a snapshot to every subscribed desktop session through the hub client.
        ///
        /// Publishes the snapshot already captured inside the caller's lock block rather than
        /// calling <see cref="BuildState"/> again here, so the payload matches the mutation
        /// that triggered it.
        /// </summary>
        private void PublishStateChanged(OperationLockStateDto state)
        {
            if (state == null)
            {
                return;
            }

            try
            {
                // Failures are logged and dropped, so lock state stays correct even when
                // subscribers miss the update.
                _hubClient.NotifyOperationLockChanged(state);
            }
            catch (Exception ex)
            {
                _logger?.LogWarning("Failed to publish operation lock state change: " + ex.Message);
            }
        }

        /// <summary>
        /// Marks the service disposed, then disposes the background reaper and waits briefly
        /// for a callback that is already running to finish.
        /// </summary>
        public void Dispose()
        {
            lock (_lock)
            {
                _disposed = true;
            }

            using (var dismissed = new ManualResetEvent(initialState: false))
            {
                // Dispose(WaitHandle) signals once callbacks in flight finish; the wait is capped
                // at 5 s so shutdown cannot hang.
                if (_reaperTimer.Dispose(dismissed))
                {
                    dismissed.WaitOne(TimeSpan.FromSeconds(5));
                }
            }
        }

        /// <summary>
        /// Internal holder record. Kept private to the service so the on-the-wire
        /// <see cref="OperationLockStateDto"/> stays the only thing callers ever see.
        /// </summary>
        private sealed class Holder
        {
            public Guid Token { get; set; }
            public OperationLockKind Kind { get; set; }
            public string Description { get; set; }
            public string SessionId { get; set; }
            public DateTime AcquiredAtUtc { get; set; }
            public DateTime LastHeartbeatUtc { get; set; }
        }
    }
}
