using TordeNia;

namespace NorviNor.Services
{
    /// <summary>
    /// Rules of the Intune synchronization that the Worker applies outside a tenant's run.
    /// </summary>
    public static class IntuneSynchronizationService
    {
        /// <summary>
        /// A run without full maintenance touches only the products flagged to publish now.
        /// </summary>
        public static bool IsAffected(Package package) => package?.MatchingSearchPattern?.PublishNow == true;
    }
}
