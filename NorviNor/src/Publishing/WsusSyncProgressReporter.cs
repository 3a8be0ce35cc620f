using System.Threading;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor.Publishing
{
    /// <summary>Counts the prepared CABs that the WSUS publish consumers take off the queue and logs the progress.</summary>
    public sealed class WsusSyncProgressReporter
    {
        private readonly int _totalCount;
        private readonly VelverenLogger _logger;
        private int _completedCount;

        public WsusSyncProgressReporter(int totalCount, VelverenLogger logger)
        {
            _totalCount = totalCount;
            _logger = logger;
        }

        public int CompletedCount => _completedCount;

        public void ReportCompleted(string title)
        {
            int completed = Interlocked.Increment(ref _completedCount);
            _logger?.LogDebug($"WSUS CAB {completed}/{_totalCount} prepared: {title}");
        }
    }
}
