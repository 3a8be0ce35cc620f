using System;
using System.Collections.Generic;

namespace AlroRex.Services.ProductTree
{
    /// <summary>
    /// Bounds RCO warning traces: each distinct key is emitted once per settings revision, with
    /// separate budgets for vendor-level keys and per-product keys (routine per-product keys have
    /// their own smaller budget). When a budget runs out a single summary decision is returned and
    /// every later new key is suppressed; all budgets reset when the settings revision changes.
    /// </summary>
    internal sealed class RcoTraceGate
    {
        internal const int VendorKeyBudget = 2000;

        /// <summary>
        /// Budget for routine per-product keys, so a flood of routine keys cannot use up
        /// the headroom left for non-routine keys.
        /// </summary>
        internal const int RoutineProductKeyBudget = 500;

        // Outer hard ceiling for per-product keys; exceeding it emits the one summary line.
        internal const int ProductKeyCeiling = 20000;

        private int _routineProductCount;
        private bool _vendorBudgetAnnounced;
        private bool _productBudgetAnnounced;

        private readonly object _sync = new object();
        private readonly HashSet<string> _vendorKeys = new HashSet<string>(StringComparer.Ordinal);
        private readonly HashSet<string> _productKeys = new HashSet<string>(StringComparer.Ordinal);
        /// <summary>
        /// long.MinValue makes the first call with any other revision clear state. If the first
        /// revision is long.MinValue, nothing is reset, and nothing needs to be.
        /// </summary>
        private long _revision = long.MinValue;

        internal RcoTraceDecision ForVendor(long settingsRevision, string key)
        {
            if (key == null)
                throw new ArgumentNullException(nameof(key));
            // One lock guards all counters, sets and flags so concurrent callers never exceed a
            // budget.
            lock (_sync)
            {
                ResetIfRevisionChanged(settingsRevision);
                // Already-emitted keys are suppressed before any budget check and never use up
                // budget.
                if (_vendorKeys.Contains(key))
                    return RcoTraceDecision.Suppress;
                // Example: after 2000 distinct vendor keys, the 2001st new key gets
                // AnnounceBudgetReached. Every later new key gets Suppress until the revision
                // changes.
                if (_vendorKeys.Count >= VendorKeyBudget)
                    return Announce(ref _vendorBudgetAnnounced);
                _vendorKeys.Add(key);
                return RcoTraceDecision.Emit;
            }
        }

        /// <summary>
        /// <paramref name="routine"/> marks the open-time JSON-traversal miss; non-routine keys
        /// never consume routine headroom.
        /// </summary>
        internal RcoTraceDecision ForProduct(long settingsRevision, string key, bool routine)
        {
            if (key == null)
                throw new ArgumentNullException(nameof(key));
            lock (_sync)
            {
                ResetIfRevisionChanged(settingsRevision);
                if (_productKeys.Contains(key))
                    return RcoTraceDecision.Suppress;
                // The ceiling is checked first and covers routine and non-routine keys together.
                // Once routine headroom is gone, non-routine keys keep emitting until 20000
                // distinct keys are held.
                if (_productKeys.Count >= ProductKeyCeiling)
                    return Announce(ref _productBudgetAnnounced);
                if (routine)
                {
                    // Routine exhaustion and the ceiling share one announced flag. If the routine
                    // budget already produced the summary, reaching the ceiling later only
                    // suppresses.
                    if (_routineProductCount >= RoutineProductKeyBudget)
                        return Announce(ref _productBudgetAnnounced);
                    // A rejected routine key is not stored, so it goes through the same budget
                    // checks again each time it arrives.
                    _routineProductCount++;
                }
                _productKeys.Add(key);
                return RcoTraceDecision.Emit;
            }
        }

        /// <summary>
        /// Returns the summary decision the first time and Suppress after that, until the flag is
        /// reset.
        /// </summary>
        private static RcoTraceDecision Announce(ref bool alreadyAnnounced)
        {
            if (alreadyAnnounced)
                return RcoTraceDecision.Suppress;
            alreadyAnnounced = true;
            return RcoTraceDecision.AnnounceBudgetReached;
        }

        private void ResetIfRevisionChanged(long settingsRevision)
        {
            if (settingsRevision == _revision)
                return;
            // A new revision restores every budget and lets each key emit again.
            _vendorKeys.Clear();
            _productKeys.Clear();
            _routineProductCount = 0;
            _vendorBudgetAnnounced = false;
            _productBudgetAnnounced = false;
            _revision = settingsRevision;
        }
    }
}
