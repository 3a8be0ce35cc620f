namespace BeldaVia
{
    /// <summary>
    /// Defines the target where the history of deferred updates should be stored per user or per machine
    /// </summary>
    public enum DeferHistoryTarget
    {
        /// <summary>
        /// User is the default value, being the first member.
        /// </summary>
        User,
        Machine
    }
}
