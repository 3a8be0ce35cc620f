using System;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;

namespace VellaRix
{
    /// <summary>
    /// Defines a performance timer for operations and an optional interval for task progress updating.
    /// </summary>
    public class PerfTimerLogger : IDisposable
    {
        private readonly string _operation;
        private readonly bool _logStop;
        private readonly Stopwatch _timer;
        private readonly Task _progressLoggingTask;
        private CancellationTokenSource _cts = new CancellationTokenSource();
        /// <summary>
        /// This is set only in Dispose, and it stays zero until the timer has been disposed.
        /// </summary>
        public TimeSpan Elapsed;

        /// <summary>
        /// Initializes a new instance of the <see cref="PerfTimerLogger"/> class.
        /// </summary>
        /// <param name="operation">The name of the operation being timed.</param>
        /// <param name="progressLoggingInterval">The interval (in seconds) between progress logging messages. 0 means no logging.</param>
        /// <param name="logStart">Indicates whether to log the start time of the operation.</param>
        /// <param name="logStop">Indicates whether to log the stop time of the operation.</param>
        /// <param name="logProgress">Indicates whether to log the progress of the operation.</param>
        public PerfTimerLogger(string operation, int progressLoggingInterval = 0, bool logStart = true, bool logStop = true, bool logProgress = true)
        {
            var token = _cts.Token;

            //Set the operation variable.
            _operation = operation;
            _logStop = logStop;

            if (logStart)
            {
                Logger.Write(_operation + " started", Logger.Severity.Information);
            }

            _timer = new Stopwatch();
            _timer.Start();

            // Check if the progressLoggingInterval is greater than 0
            if (progressLoggingInterval > 0)
            {
                // The loop writes one progress line straight away, then one after each interval
                // until cancelled. With an interval of 30, lines appear at about 0 s, 30 s, 60 s
                // and so on.
                _progressLoggingTask = Task.Run(() =>
                {
                    while (!token.IsCancellationRequested)
                    {
                        if (logProgress)
                        {
                            // Get additional properties from the timer
                            string elapsedTimeString = string.Format("{0:D2}:{1:D2}:{2:D2}", _timer.Elapsed.Hours, _timer.Elapsed.Minutes, _timer.Elapsed.Seconds);

                            // Construct the log message with additional information
                            Logger.Write(_operation + " in progress... [Elapsed Time: " + elapsedTimeString + "]", Logger.Severity.Information);
                        }

                        // Wait for the specified logging interval before checking cancellation
                        try
                        {
                            // Wait(token) throws OperationCanceledException on cancellation. That
                            // exception is caught without a break, so the loop ends only through
                            // the while check on the token.
                            Task.Delay(progressLoggingInterval * 1000, token).Wait(token);
                        }
                        catch (TaskCanceledException)
                        {
                            break;
                        }
                        catch (OperationCanceledException)
                        {
                            // Task was cancelled - ignore
                        }
                    }
                }, token);
            }
        }

        /// <summary>
        /// Disposes the <see cref="PerfTimerLogger"/> and logs the elapsed time of the operation.
        /// </summary>
        public void Dispose()
        {
            // Stop timer:
            _timer.Stop();
            this.Elapsed = _timer.Elapsed;

            // Cancel progress logging task:
            _cts.Cancel();
            // This is disposed before the wait below. The task has already read the token, so it
            // sees the cancellation and not the disposal.
            _cts.Dispose();

            if (_progressLoggingTask != null)
            {
                try
                {
                    _progressLoggingTask.Wait();
                }
                catch (AggregateException ex)
                {
                    // Cancellation before the task starts shows up as a TaskCanceledException and
                    // is not logged.
                    if (!ex.InnerExceptions.Any(e => e is TaskCanceledException))
                    {
                        Logger.WriteException("while waiting for the progress logging task to complete", ex, Logger.Severity.Errors);
                    }
                }
            }

            if (_logStop)
            {
                // Get additional properties from the timer
                string elapsedTimeString = String.Format("{0} minutes {1} seconds {2} milliseconds", Math.Floor(Elapsed.TotalMinutes), Elapsed.Seconds, Elapsed.Milliseconds);

                // Construct the log message with additional information
                Logger.Write(_operation + " finished with Elapsed Time: " + elapsedTimeString, Logger.Severity.Information);
            }
        }
    }
}
