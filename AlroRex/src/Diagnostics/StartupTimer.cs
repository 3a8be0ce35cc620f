using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Hosting;
using AlroRex.Factories;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Diagnostics
{
    /// <summary>
    /// Lightweight startup instrumentation. Records how long each named startup phase takes
    /// and emits the results as logging.
    ///
    /// Phases are timed independently, so they may overlap.
    /// </summary>
    public static class StartupTimer
    {
        public const string LogPrefix = "[StartupPerf]";
        public const string LoggerCategory = "StartupPerf";

        /// <summary>
        /// Guards every read and write of _phases, because phases can be recorded from several
        /// threads during startup.
        /// </summary>
        private static readonly object _gate = new object();
        /// <summary>
        /// Process-wide and kept until Reset, so each summary covers every phase recorded since the
        /// last Reset.
        /// </summary>
        private static readonly List<PhaseResult> _phases = new List<PhaseResult>();

        /// <summary>One recorded startup phase with the time it took, in milliseconds.</summary>
        public sealed class PhaseResult
        {
            public PhaseResult(string name, long elapsedMs)
            {
                Name = name;
                ElapsedMs = elapsedMs;
            }

            public string Name { get; }
            public long ElapsedMs { get; }
        }

        /// <summary>
        /// Creates a dedicated "StartupPerf" logger. Returns <c>null</c> when no factory is
        /// available or the logger cannot be created, so callers can degrade to timing without
        /// logging.
        /// </summary>
        public static VelverenLogger TryCreateLogger(ILoggerFactory loggerFactory)
        {
            try
            {
                // A null factory yields null without throwing, and any exception from the factory
                // also yields null.
                return loggerFactory?.CreateInstance(LoggerCategory);
            }
            catch
            {
                return null;
            }
        }

        /// <summary>
        /// Starts a named phase. Dispose the returned scope to stop timing and record the
        /// phase. Callers usually wrap it in <c>using</c>:
        /// <code>using (StartupTimer.Measure(logger, "Services.Resolve"))</code>
        /// </summary>
        public static IDisposable Measure(VelverenLogger logger, string phaseName)
        {
            try
            {
                // Both scopes still record into the summary; only PhaseScope also writes a log
                // line through the perf timer.
                return logger != null
                    ? new PhaseScope(logger, phaseName)
                    : new UnloggedPhaseScope(phaseName);
            }
            catch
            {
                // A failing scope constructor must not break the caller's using block, so it gets
                // a scope whose Dispose does nothing.
                return NoOpScope.Instance;
            }
        }

        /// <summary>Records a phase's elapsed time so it appears in summaries.</summary>
        public static void Record(string phaseName, long elapsedMs)
        {
            // Null, empty or whitespace names are dropped, so they never appear in the summary.
            if (string.IsNullOrWhiteSpace(phaseName))
            {
                return;
            }

            try
            {
                lock (_gate)
                {
                    _phases.Add(new PhaseResult(phaseName, elapsedMs));
                }
            }
            catch
            {
                // Instrumentation must never disrupt startup.
            }
        }

        /// <summary>
        /// Records a phase's elapsed time so it appears in summaries and also writes it
        /// immediately as a debug log line.
        /// </summary>
        public static void Record(VelverenLogger logger, string phaseName, long elapsedMs)
        {
            if (string.IsNullOrWhiteSpace(phaseName))
            {
                return;
            }

            // Recorded before logging, so the phase reaches the summary even when the log write
            // throws.
            Record(phaseName, elapsedMs);

            try
            {
                logger?.LogDebug($"{LogPrefix} {phaseName} took {elapsedMs} ms");
            }
            catch
            {
                // never disrupt startup for diagnostics
            }
        }

        /// <summary>Returns a snapshot of the phases recorded so far, in recording order.</summary>
        public static IReadOnlyList<PhaseResult> GetPhases()
        {
            lock (_gate)
            {
                // A copy, so callers can enumerate it without holding the lock while other threads
                // keep recording.
                return new List<PhaseResult>(_phases);
            }
        }

        /// <summary>
        /// Emits all recorded phases as logging, slowest first. No-op when the logger is null.
        /// </summary>
        /// <param name="logger">Logger to write to.</param>
        /// <param name="summaryTitle">Short label for the summary block, e.g. "NG UI startup".</param>
        public static void LogSummary(VelverenLogger logger, string summaryTitle)
        {
            if (logger == null)
            {
                return;
            }

            try
            {
                List<PhaseResult> snapshot;
                lock (_gate)
                {
                    // Snapshot taken under the lock so logging, which may be slow, runs without
                    // holding it.
                    snapshot = new List<PhaseResult>(_phases);
                }

                if (snapshot.Count == 0)
                {
                    logger.LogDebug($"{LogPrefix} {summaryTitle}: no startup phases were recorded.");
                    return;
                }

                // A plain sum over possibly overlapping phases, e.g. 300 ms and 200 ms running in
                // parallel report 500 ms.
                long total = 0;
                foreach (PhaseResult phase in snapshot)
                {
                    total += phase.ElapsedMs;
                }

                logger.LogInformation($"{LogPrefix} {summaryTitle}: {snapshot.Count} phases, {total} ms measured in total. " +
                                      "Phases are listed slowest first; they may overlap, so the total is the sum of measured phases and not necessarily wall-clock time.");

                // Ties on elapsed time are ordered by name, so the listing is stable between runs.
                foreach (PhaseResult phase in snapshot.OrderByDescending(p => p.ElapsedMs).ThenBy(p => p.Name, StringComparer.Ordinal))
                {
                    logger.LogInformation($"{LogPrefix}   {phase.ElapsedMs,8} ms  {phase.Name}");
                }
            }
            catch
            {
                // never disrupt startup for diagnostics
            }
        }

        /// <summary>
        /// Clears all recorded phases.
        /// </summary>
        public static void Reset()
        {
            lock (_gate)
            {
                _phases.Clear();
            }
        }

        private sealed class PhaseScope : IDisposable
        {
            private readonly VelverenLogger _logger;
            private readonly string _phaseName;
            private readonly VelverenPerfTimerLogger _perfTimer;
            private bool _disposed;

            internal PhaseScope(VelverenLogger logger, string phaseName)
            {
                _logger = logger;
                _phaseName = phaseName;
                _perfTimer = logger.StartPerfTimer($"{LogPrefix} {phaseName}");
            }

            public void Dispose()
            {
                // A second Dispose does nothing, so a phase is recorded only once.
                if (_disposed)
                {
                    return;
                }

                _disposed = true;

                try
                {
                    // The perf timer is disposed before Elapsed is read, so the recorded value is
                    // the final elapsed time.
                    _perfTimer.Dispose();
                    // Truncates fractional milliseconds, e.g. 12.9 ms is recorded as 12.
                    Record(_logger, _phaseName, (long)_perfTimer.Elapsed.TotalMilliseconds);
                }
                catch
                {
                    // Instrumentation must never disrupt startup.
                }
            }
        }

        private sealed class NoOpScope : IDisposable
        {
            internal static readonly NoOpScope Instance = new NoOpScope();

            private NoOpScope()
            {
            }

            public void Dispose()
            {
            }
        }

        /// <summary>
        /// Fallback scope used when no logger is available. It still measures
        /// elapsed wall time and records it into the startup summary.
        /// </summary>
        private sealed class UnloggedPhaseScope : IDisposable
        {
            private readonly string _phaseName;
            private readonly Stopwatch _stopwatch;
            private bool _disposed;

            internal UnloggedPhaseScope(string phaseName)
            {
                _phaseName = phaseName;
                _stopwatch = Stopwatch.StartNew();
            }

            public void Dispose()
            {
                if (_disposed)
                {
                    return;
                }

                _disposed = true;
                // Stopped before reading so the recorded value does not grow while Record runs.
                _stopwatch.Stop();
                Record(_phaseName, _stopwatch.ElapsedMilliseconds);
            }
        }
    }
}
