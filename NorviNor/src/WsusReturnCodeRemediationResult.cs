using System.Collections.Generic;

namespace NorviNor
{
    /// <summary>
    /// Skipped carries an empty list, so HasChanges is false for a skipped update and SkipReason
    /// tells it apart from an unchanged one.
    /// </summary>
    public sealed class WsusReturnCodeRemediationResult
    {
        private WsusReturnCodeRemediationResult(string skipReason, IReadOnlyList<string> differences)
        {
            SkipReason = skipReason;
            Differences = differences;
        }

        /// <summary>Why remediation did not inspect the update, or null if it did.</summary>
        public string SkipReason { get; }

        /// <summary>Where the published codes diverge from the expected ones; empty when they agreed.</summary>
        public IReadOnlyList<string> Differences { get; }

        /// <summary>True when remediation actually rewrote the published codes.</summary>
        public bool HasChanges => Differences.Count > 0;

        /// <summary>
        /// Never a null list, so HasChanges can be read without a null check.
        /// </summary>
        internal static WsusReturnCodeRemediationResult Skipped(string reason) => new WsusReturnCodeRemediationResult(reason, new List<string>());

        internal static WsusReturnCodeRemediationResult Compared(IReadOnlyList<string> differences) => new WsusReturnCodeRemediationResult(null, differences);
    }
}
