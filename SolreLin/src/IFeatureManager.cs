/*
 * Declares twelve read-only flags, each reporting whether one feature is allowed, plus a method
 * that returns feature states as string and bool pairs.
 */
using System;
using System.Collections.Generic;

namespace SolreLin
{
    public interface IFeatureManager
    {
        #region Public Properties

        bool AllowAdvancedInsights { get; }
        bool AllowCustomProducts { get; }
        bool AllowIntuneADR { get; }
        bool AllowIntuneFilters { get; }
        bool AllowIntuneMultitenancy { get; }
        bool AllowIntunePublishing { get; }
        bool AllowLimitedTelemetry { get; }
        bool AllowPatchInsights { get; }
        bool AllowPausePublishing { get; }
        bool AllowSccmPublishing { get; }
        bool AllowWebhookScoping { get; }
        bool AllowWsusPublishing { get; }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Item1 is a string and Item2 its flag; the interface sets neither the order of the pairs
        /// nor which names must appear.
        /// </summary>
        IEnumerable<Tuple<string, bool>> GetFeatureStatus();

        #endregion Public Methods
    }
}
