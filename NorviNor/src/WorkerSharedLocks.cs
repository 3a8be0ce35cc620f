using System.Threading;

namespace NorviNor
{
    /// <summary>
    /// Process-wide synchronization primitives shared by separate run instances that read and
    /// write the same published-items CSV and related files, so instance <c>lock</c> fields
    /// don't cover them.
    /// </summary>
    internal static class WorkerSharedLocks
    {
        /// <summary>
        /// Counts in-flight runs across all instances. Changed only through Interlocked, read
        /// through Volatile.
        /// </summary>
        private static int _activeRuns;

        /// <summary>
        /// Number of runs currently in flight.
        /// </summary>
        internal static int ActiveRuns => Volatile.Read(ref _activeRuns);

        /// <summary>Increment the active-run counter. Returns the new value.</summary>
        internal static int EnterRun() => Interlocked.Increment(ref _activeRuns);

        /// <summary>Decrement the active-run counter. Floors at zero so a stray extra exit can't underflow.</summary>
        internal static void ExitRun()
        {
            // The compare-exchange loop retries when another thread changes the count between the
            // read and the write, so a decrement is never lost. A count of zero is left unchanged.
            while (true)
            {
                var current = Volatile.Read(ref _activeRuns);
                if (current <= 0) return;
                if (Interlocked.CompareExchange(ref _activeRuns, current - 1, current) == current) return;
            }
        }

        /// <summary>True when no other run was already in flight at the moment this run entered.</summary>
        internal static bool IsSoleRun(int countOnEnter) => countOnEnter <= 1;

        /// <summary>Test-only reset. Must only be called when no test in the method holds a lock.</summary>
        internal static void ResetForTests()
        {
            // Sets the count straight to zero whatever runs are in flight; the lock objects are
            // not touched.
            Interlocked.Exchange(ref _activeRuns, 0);
        }

        /// <summary>
        /// Guards the whole "load CSV → mutate → save CSV" window on
        /// <c>PublishedSwItems.csv</c>. Held via <c>lock (CsvWrite) { … }</c>.
        /// </summary>
        internal static readonly object CsvWrite = new object();

        /// <summary>
        /// Guards writes to the Republished* file.
        /// </summary>
        internal static readonly object RepublishedFile = new object();

        /// <summary>
        /// Guards clearing the publish-now trigger files.
        /// </summary>
        internal static readonly object PublishNowClear = new object();
    }
}
