/*
 * Times one operation with a Stopwatch and logs its start, periodic progress and finish at
 * Information level. The constructor logs the start, starts the clock and, if an interval is
 * given, starts a background loop. Dispose, or StopPerfTimer, stops the clock, stores Elapsed,
 * cancels and waits for that loop, then logs the finish. Until it is disposed, the progress loop
 * keeps writing.
 */
using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger.Extensions;

namespace velveren.Logger
{
    public class VelverenPerfTimerLogger : IDisposable
    {
        private readonly VelverenLogger _logger;
        private readonly bool _logStop;
        private readonly string _operation;
        private readonly Task _progressLoggingTask;
        private readonly Stopwatch _timer;
        private readonly CancellationTokenSource _cts = new CancellationTokenSource();
        /// <summary>
        /// Stays zero until Dispose copies the stopwatch reading into it.
        /// </summary>
        public TimeSpan Elapsed;

        public VelverenPerfTimerLogger(VelverenLogger logger, string operation, int progressLoggingInterval, bool logStart, bool logStop, bool logProgress)
        {
            _logger = logger;

            _logStop = logStop;
            var cancellationToken = _cts.Token;

            _operation = operation;

            if (logStart)
            {
                _logger.LogInformation<string>($"{_operation} started");
            }

            _timer = new Stopwatch();
            _timer.Start();

            // The interval is in seconds, so 30 gives a 30000 ms delay. Zero or a negative value
            // starts no task.
            if (progressLoggingInterval > 0)
            {
                _progressLoggingTask = Task.Run(() =>
                {
                    while (!cancellationToken.IsCancellationRequested)
                    {
                        try
                        {
                            // Cancelling the token during the delay ends the wait with a
                            // cancellation exception, and the catches below leave the loop.
                            Task.Delay(progressLoggingInterval * 1000, cancellationToken).Wait(cancellationToken);
                        }
                        catch (TaskCanceledException)
                        {
                            break;
                        }
                        catch (OperationCanceledException)
                        {
                            break;
                        }
                        // Checked again so that no progress line is written after Dispose has
                        // cancelled.
                        if (logProgress && !cancellationToken.IsCancellationRequested)
                        {
                            _logger.LogInformation<string>($"{_operation} in progress...");
                        }
                    }
                }
                , cancellationToken);
            }
        }

        public void Dispose()
        {
            _timer.Stop();
            Elapsed = _timer.Elapsed;

            // Cancel and dispose the CTS
            _cts.Cancel();
            _cts.Dispose();

            if (_progressLoggingTask != null)
            {
                // Task's execution can cause exceptions to occur. We want to know about those exceptions but
                // we do not want them to interfere with the normal operations of the application.
                try
                {
                    _progressLoggingTask.Wait();
                }
                catch (AggregateException ae)
                {
                    // A TaskCanceledException means the task was cancelled before it started and
                    // is ignored. Any other fault is logged at Error.
                    if (!ae.InnerExceptions.Any(e => e is TaskCanceledException))
                    {
                        _logger.LogException($"while waiting for the progress logging task to complete", ae);
                    }
                }
            }
            

            if (_logStop)
            {
                // For example, 125.5 seconds gives "2 minutes 5 seconds 500 milliseconds", because
                // TotalMinutes 2.09 floors to 2.
                string elapsedTimeMessage = $"{Math.Floor(Elapsed.TotalMinutes)} minutes {Elapsed.Seconds} seconds {Elapsed.Milliseconds} milliseconds";

                _logger.LogInformation<string>($"{_operation} finished with Elapsed Time: {elapsedTimeMessage}");
            }
        }
    }
}
