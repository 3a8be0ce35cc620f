using AlroRex.ConfigApi.DTOs;

namespace AlroRex.ConfigApi
{
    /// <summary>
    /// Pure policy/helpers for the <c>SettingsApplied</c> SignalR notification.
    /// </summary>
    public static class SettingsAppliedNotificationPolicy
    {
        /// <summary>
        /// A <c>SettingsApplied</c> notification is acted on only when it specifies an
        /// <c>originSessionId</c> that differs from the receiving client's session.
        /// Notifications without an origin session, or originating from the receiving
        /// session, are ignored.
        /// </summary>
        public static bool ShouldNotify(string originSessionId, string receivingSessionId)
        {
            // An origin that is missing or only whitespace never triggers a notification, whatever
            // the receiving session is.
            if (string.IsNullOrWhiteSpace(originSessionId)) return false;
            // A null receiving session never equals a non-blank origin, so it returns true.
            // Session IDs are compared case-insensitively, so "AB" and "ab" count as the same
            // session.
            return !string.Equals(originSessionId, receivingSessionId, System.StringComparison.OrdinalIgnoreCase);
        }

        public static bool ShouldNotify(SettingsAppliedInfo info, string receivingSessionId)
        {
            // A null info means no notification.
            return info != null && ShouldNotify(info.OriginSessionId, receivingSessionId);
        }
    }

    /// <summary>
    /// Thread-safe tracker of the most recent applied settings revision.
    /// </summary>
    public sealed class SettingsRevisionTracker
    {
        /// <summary>
        /// -1 is the "never set" sentinel. Set accepts any long, so setting a negative value makes
        /// HasValue false again.
        /// </summary>
        private long _current = -1;

        /// <summary>The most recently set revision, or -1 when none has been set yet.</summary>
        public long Current => System.Threading.Interlocked.Read(ref _current);

        /// <summary>True once a non-negative revision has been set.</summary>
        public bool HasValue => System.Threading.Interlocked.Read(ref _current) >= 0;

        /// <summary>
        /// Exchange gives an atomic 64-bit write on 32-bit processes. It replaces the value
        /// unconditionally, so an older revision can overwrite a newer one.
        /// </summary>
        public void Set(long revision) => System.Threading.Interlocked.Exchange(ref _current, revision);
    }
}
