using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;

namespace CalteVan.Diagnostics
{
    /// <summary>
    /// Tracks performance metrics for product tree filtering operations
    /// Helps identify bottlenecks and measure optimization improvements
    /// </summary>
    public class FilterPerformanceMetrics
    {
        /// <summary>
        /// Measures only the span between Start and Stop. Phase timings are recorded separately and
        /// do not feed into this timer.
        /// </summary>
        private readonly Stopwatch _overallTimer = new Stopwatch();
        /// <summary>
        /// Keyed by phase or metric name. Recording the same name again replaces the earlier value
        /// rather than adding to it.
        /// </summary>
        private readonly Dictionary<string, long> _timings = new Dictionary<string, long>();
        private readonly Dictionary<string, int> _counts = new Dictionary<string, int>();

        /// <summary>
        /// Performance tracking enabled flag
        /// </summary>
        public bool IsEnabled { get; set; } = false;

        /// <summary>
        /// Total number of products being filtered
        /// </summary>
        public int TotalProducts { get; set; }

        /// <summary>
        /// Number of products that matched the filter
        /// </summary>
        public int MatchingProducts { get; set; }

        /// <summary>
        /// Whether filter index was used (O(1) vs O(n) lookup)
        /// </summary>
        public bool UsedFilterIndex { get; set; }

        /// <summary>
        /// Whether text filter was applied
        /// </summary>
        public bool HasTextFilter { get; set; }

        /// <summary>
        /// Whether advanced filters were applied
        /// </summary>
        public bool HasAdvancedFilters { get; set; }

        /// <summary>
        /// Starts performance tracking for the entire filter operation
        /// </summary>
        public void Start()
        {
            // While IsEnabled is false (the default), Start, RecordTiming, RecordCount and Stop do
            // nothing, and GenerateReport returns only a fixed message.
            if (!IsEnabled) return;
            _overallTimer.Restart();
        }

        /// <summary>
        /// Records a timing metric for a specific phase
        /// </summary>
        /// <param name="phase">Name of the phase (e.g., "Text Filter", "Advanced Filter")</param>
        /// <param name="milliseconds">Time taken in milliseconds</param>
        public void RecordTiming(string phase, long milliseconds)
        {
            if (!IsEnabled) return;
            // A phase timed twice keeps only its last duration.
            _timings[phase] = milliseconds;
        }

        /// <summary>
        /// Records a count metric for a specific operation
        /// </summary>
        /// <param name="metric">Name of the metric (e.g., "Index Lookups", "Arch Sets Generated")</param>
        /// <param name="count">Count value</param>
        public void RecordCount(string metric, int count)
        {
            if (!IsEnabled) return;
            _counts[metric] = count;
        }

        /// <summary>
        /// Stops overall timing
        /// </summary>
        public void Stop()
        {
            if (!IsEnabled) return;
            _overallTimer.Stop();
        }

        /// <summary>
        /// Gets total elapsed time in milliseconds
        /// </summary>
        public long TotalMilliseconds => _overallTimer.ElapsedMilliseconds;

        /// <summary>
        /// Gets timing for a specific phase
        /// </summary>
        public long GetTiming(string phase)
        {
            // An unrecorded phase reads as 0, the same as a phase recorded at 0 ms.
            return _timings.TryGetValue(phase, out var ms) ? ms : 0;
        }

        /// <summary>
        /// Gets count for a specific metric
        /// </summary>
        public int GetCount(string metric)
        {
            return _counts.TryGetValue(metric, out var count) ? count : 0;
        }

        /// <summary>
        /// Gets products per second throughput
        /// </summary>
        public double ProductsPerSecond
        {
            get
            {
                // Guards against dividing by zero. A run under 1 ms therefore reports 0
                // products/sec. Example: 5,000 products in 250 ms gives 20,000 products/sec.
                if (TotalMilliseconds == 0) return 0;
                return (TotalProducts * 1000.0) / TotalMilliseconds;
            }
        }

        /// <summary>
        /// Generates a performance report as a formatted string
        /// </summary>
        public string GenerateReport()
        {
            if (!IsEnabled)
                return "Performance metrics not enabled";

            var report = new StringBuilder();
            report.AppendLine("=== Product Tree Filter Performance Report ===");
            report.AppendLine();

            // Overall statistics
            report.AppendLine($"Total Time: {TotalMilliseconds:N0} ms");
            // Math.Max keeps the divisor at least 1 when there are no products. Example: 300
            // matched of 1,200 total prints 25.0%.
            report.AppendLine($"Products: {TotalProducts:N0} total, {MatchingProducts:N0} matched ({(MatchingProducts * 100.0 / Math.Max(1, TotalProducts)):F1}%)");
            report.AppendLine($"Throughput: {ProductsPerSecond:N0} products/sec");
            report.AppendLine();

            // Filter configuration
            report.AppendLine("Filter Configuration:");
            report.AppendLine($"  - Used Filter Index: {UsedFilterIndex}");
            report.AppendLine($"  - Text Filter Active: {HasTextFilter}");
            report.AppendLine($"  - Advanced Filters Active: {HasAdvancedFilters}");
            report.AppendLine();

            // Phase timings
            if (_timings.Any())
            {
                report.AppendLine("Phase Timings:");
                // Slowest phase first.
                var sortedTimings = _timings.OrderByDescending(kvp => kvp.Value);
                
                foreach (var timing in sortedTimings)
                {
                    // Percentages are relative to the overall timer, so phases that overlap or run
                    // outside Start and Stop can make the column add up to more or less than 100%.
                    var percentage = (timing.Value * 100.0) / Math.Max(1, TotalMilliseconds);
                    report.AppendLine($"  {timing.Key,-40} {timing.Value,6:N0} ms ({percentage,5:F1}%)");
                }
                report.AppendLine();
            }

            // Counts
            if (_counts.Any())
            {
                report.AppendLine("Counts:");
                // Counts are listed alphabetically by name, not by value.
                foreach (var count in _counts.OrderBy(kvp => kvp.Key))
                {
                    report.AppendLine($"  {count.Key,-40} {count.Value,8:N0}");
                }
                report.AppendLine();
            }

            // Performance analysis
            if (_timings.Any())
            {
                var slowestPhase = _timings.OrderByDescending(kvp => kvp.Value).First();
                var slowestPercentage = (slowestPhase.Value * 100.0) / Math.Max(1, TotalMilliseconds);

                report.AppendLine("Bottleneck Analysis:");
                report.AppendLine($"  Slowest Phase: {slowestPhase.Key}");
                report.AppendLine($"  Time: {slowestPhase.Value:N0} ms ({slowestPercentage:F1}% of total)");
                
                // Above 50% prints CRITICAL, above 30% prints WARNING, and 30% or below adds no
                // line.
                if (slowestPercentage > 50)
                {
                    report.AppendLine($"  ? CRITICAL: This phase consumes over half the total time!");
                }
                else if (slowestPercentage > 30)
                {
                    report.AppendLine($"  ? WARNING: This phase is a significant bottleneck");
                }
                report.AppendLine();
            }

            // Recommendations
            report.AppendLine("Recommendations:");
            
            if (!UsedFilterIndex && HasAdvancedFilters)
            {
                report.AppendLine($"  ? Filter index not used! Check if FilterIndex is null or not built.");
            }
            
            // Also triggers when the overall time is 0 ms, because ProductsPerSecond then returns
            // 0.
            if (ProductsPerSecond < 1000)
            {
                report.AppendLine($"  ? Low throughput ({ProductsPerSecond:N0} products/sec). Target is 10,000+ products/sec.");
            }
            
            // Example: 400 products taking 150 ms triggers this; 600 products in the same time
            // does not.
            if (TotalMilliseconds > 100 && TotalProducts < 500)
            {
                report.AppendLine($"  ? Slow filtering for small product count. Check for O(n²) operations.");
            }
            
            var uiUpdateTime = GetTiming("UI Update");
            // Each phase check compares against 30% of the overall time. With a 200 ms total, a
            // phase taking more than 60 ms triggers its hint. Phase names must match exactly, or
            // GetTiming returns 0 and the check never fires.
            if (uiUpdateTime > TotalMilliseconds * 0.3)
            {
                report.AppendLine($"  ?? UI updates are slow. Consider virtualizing tree view or batching updates.");
            }

            var textFilterTime = GetTiming("Text Filter");
            if (textFilterTime > TotalMilliseconds * 0.3)
            {
                report.AppendLine($"  ?? Text filtering is slow. Ensure lowercase strings are cached.");
            }

            var advancedFilterTime = GetTiming("Advanced Filter");
            if (advancedFilterTime > TotalMilliseconds * 0.3)
            {
                report.AppendLine($"  ?? Advanced filtering is slow. Ensure filter index is being used (O(1) lookups).");
            }

            return report.ToString();
        }

        /// <summary>
        /// Generates the performance report when tracking is enabled
        /// </summary>
        public void LogReport()
        {
            if (!IsEnabled) return;

            var report = GenerateReport();
        }

        /// <summary>
        /// Resets all metrics for the next filter operation
        /// </summary>
        public void Reset()
        {
            // Reset runs even when tracking is disabled and leaves IsEnabled unchanged.
            _overallTimer.Reset();
            _timings.Clear();
            _counts.Clear();
            TotalProducts = 0;
            MatchingProducts = 0;
            UsedFilterIndex = false;
            HasTextFilter = false;
            HasAdvancedFilters = false;
        }
    }

    /// <summary>
    /// Helper class for timing specific phases of filtering
    /// </summary>
    public class PerformanceTimer : IDisposable
    {
        private readonly FilterPerformanceMetrics _metrics;
        private readonly string _phaseName;
        private readonly Stopwatch _timer;

        /// <summary>
        /// The stopwatch starts in the constructor, so the measured phase is the lifetime of the
        /// using block that creates this timer.
        /// </summary>
        public PerformanceTimer(FilterPerformanceMetrics metrics, string phaseName)
        {
            _metrics = metrics;
            _phaseName = phaseName;
            _timer = Stopwatch.StartNew();
        }

        public void Dispose()
        {
            _timer.Stop();
            // A null metrics object is skipped. A disabled one drops the value inside
            // RecordTiming. Disposing again records the same stopped elapsed time once more.
            _metrics?.RecordTiming(_phaseName, _timer.ElapsedMilliseconds);
        }
    }
}
