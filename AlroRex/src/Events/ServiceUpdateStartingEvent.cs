namespace AlroRex.Events
{
    /// <summary>
    /// Published immediately before the Administrator Service exits to apply
    /// a self-update. Subscribers should show a "service restarting" UI
    /// state and expect a brief connection drop.
    /// </summary>
    public class ServiceUpdateStartingEvent
    {
        /// <summary>
        /// The version being installed, and who started the update.
        /// </summary>
        public string TargetVersion { get; set; }
        public string InitiatedBy { get; set; }
    }
}
