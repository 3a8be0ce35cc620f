/*
 * Runs a blocking polling loop that wakes every short sleep slice and asks the telemetry engine to
 * send a heartbeat stamped with the current UTC time once the longer heartbeat interval has passed
 * since the last recorded beat. Start blocks the calling thread until another thread sets Stop, so
 * it needs a thread of its own. Stop and TelemetryEngine each have their own lock, so they can be
 * read and replaced from other threads while the loop runs. LastHeartBeat starts at construction
 * time, so the first beat comes only after one full interval.
 */
using System;
using System.Threading;
using VellaRix;

namespace PrivoLia
{
    public class HeartBeat
    {
        /// <summary>
        /// Default polling interval, which also bounds how long it takes for Stop to take effect.
        /// </summary>
        private readonly TimeSpan SLEEP_TIME_SLICE = TimeSpan.FromSeconds(3);
        /// <summary>
        /// Default gap between beats; because it is checked only once per sleep slice, the real
        /// spacing can run up to one slice longer.
        /// </summary>
        private readonly TimeSpan HEARTBEAT_TIME_SLICE = TimeSpan.FromHours(4);
        private object _stopLocker = new object();
        private bool _stop;
        private object _telemetryLocker = new object();
        private Telemetry _telemetryEngine;

        public HeartBeat(Telemetry telemetryEngine)
        {
            TelemetryEngine = telemetryEngine;
            LastHeartBeat = DateTime.UtcNow;
        }

        /// <summary>
        /// The chained constructor runs first; readonly fields may still be reassigned here.
        /// </summary>
        public HeartBeat(Telemetry telemetryEngine, TimeSpan sleepTimeSlice, TimeSpan heartbeatTimeSlice) : this(telemetryEngine)
        {
            SLEEP_TIME_SLICE = sleepTimeSlice;
            HEARTBEAT_TIME_SLICE = heartbeatTimeSlice;
        }

        public DateTime LastHeartBeat { get; private set; }

        public bool Stop
        {
            get
            {
                lock (_stopLocker)
                {
                    return _stop;
                }
            }
            set
            {
                lock (_stopLocker)
                {
                    _stop = value;
                }
            }
        }

        public Telemetry TelemetryEngine
        {
            get
            {
                lock (_telemetryLocker)
                {
                    return _telemetryEngine;
                }
            }
            set
            {
                lock (_telemetryLocker)
                {
                    _telemetryEngine = value;
                }
            }
        }

        public void Start()
        {
            try
            {
                Logger.Write("Starting heartbeat");
                do
                {
                    Thread.Sleep(SLEEP_TIME_SLICE);

                    // This is the time elapsed since the last beat: if the last beat was at
                    // 10:00:00 and it is now 14:00:02, the result is 4h0m2s, which is at least 4h,
                    // so a beat is sent.
                    var nextHeartbeat = DateTime.UtcNow.Subtract(LastHeartBeat);
                    if (nextHeartbeat >= HEARTBEAT_TIME_SLICE)
                    {
                        try
                        {
                            Logger.Write("Sending heartbeat");
                            TelemetryEngine.SendHeartbeat(DateTime.UtcNow);
                        }
                        catch (Exception e)
                        {
                            Logger.WriteException("while sending heartbeat", e);
                        }

                        // Updated even when sending failed, so a failing send is retried after
                        // another full interval rather than on every slice.
                        LastHeartBeat = DateTime.UtcNow;
                    }
                } while (!Stop);

                Logger.Write("Stopping heartbeat");
            }
            catch (ThreadAbortException)
            {
                // Marks the loop as stopped so that readers of Stop see it after an abort.
                Stop = true;
            }
            catch (Exception e)
            {
                Logger.WriteException("while starting to monitor for sending heartbeats", e);
            }
        }
    }
}
