using System;
using System.Collections.Generic;

namespace AlroRex.Licensing.Interfaces
{
    /// <summary>
    /// Reports which product features the current license enables; each property is true only when
    /// that feature may be used.
    /// </summary>
    public interface IFeatureManager
    {
        /// <summary>
        /// Each flag gates one feature, and GetFeatureStatus reports the same features as name and
        /// enabled pairs for display or logging.
        /// </summary>
        bool AllowAdvancedInsights { get; }
        bool AllowCustomProducts { get; }
        bool AllowDuplicateCleanup { get; }
        bool AllowIntuneADR { get; }
        bool AllowIntuneFilters { get; }
        bool AllowIntuneMultitenancy { get; }
        bool AllowIntunePublishing { get; }
        bool AllowLimitedTelemetry{ get; }
        bool AllowMigration { get; }
        bool AllowPatchInsights { get; }
        bool AllowPausePublishing { get; }
        bool AllowSccmPublishing { get; }
        bool AllowWebhookScoping { get; }
        bool AllowWsusPublishing { get; }

        /// <summary>
        /// Get the statuses of all account features.
        /// </summary>
        /// <returns>
        /// A list of tuples, where Item1 is the feature name and Item2 is the enabled status.
        /// </returns>
        IEnumerable<Tuple<string, bool>> GetFeatureStatus();
    }
}
