namespace AlroRex.Events
{
    /// <summary>
    /// Published once the new Administrator Service version is back up and
    /// healthy after a self-update. Subscribers refresh their state.
    /// <para>
    /// If something went wrong (download failed, verification rejected, the
    /// helper rolled back, etc.), <see cref="Success"/> is false and
    /// <see cref="ErrorMessage"/> carries a user-readable reason.
    /// </para>
    /// </summary>
    public class ServiceUpdateCompleteEvent
    {
        /// <summary>
        /// NewVersion has meaning only when Success is true; when it is false, ErrorMessage says
        /// why.
        /// </summary>
        public string NewVersion { get; set; }
        public bool Success { get; set; }
        public string ErrorMessage { get; set; }
    }
}
