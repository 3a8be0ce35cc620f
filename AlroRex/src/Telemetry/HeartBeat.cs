/*
 * Runs a blocking loop that sends a telemetry heartbeat through a Telemetry instance at a fixed
 * interval until asked to stop. Start is meant to run on its own thread. The loop wakes every
 * sleep slice, compares the time since LastHeartBeat with the heartbeat slice, and sends once that
 * slice has passed. Stop and TelemetryEngine each have their own lock, so another thread can end
 * the loop or swap the engine while it runs.
 */
using System;
using System.Threading;
using VellaRix;

namespace AlroRex.Telemetry
{
    public class HeartBeat
    {
        private readonly TimeSpan HEARTBEAT_TIME_SLICE = TimeSpan.FromHours(4);
        private readonly TimeSpan SLEEP_TIME_SLICE = TimeSpan.FromSeconds(3);
        private bool _stop;
        private readonly object _stopLocker = new object();
        private Telemetry _telemetryEngine;
        private readonly object _telemetryLocker = new object();

        public HeartBeat(Telemetry telemetryEngine)
        {
            TelemetryEngine = telemetryEngine;
            // Starting the clock at construction means the first heartbeat goes out one full
            // heartbeat slice after construction, not when Start is called.
            LastHeartBeat = DateTime.UtcNow;
        }

        public HeartBeat(Telemetry telemetryEngine, TimeSpan sleepTimeSlice, TimeSpan heartbeatTimeSlice) : this(
            telemetryEngine)
        {
            // Readonly fields can still be assigned here. The chained constructor has already run,
            // so these values replace the 3-second and 4-hour defaults.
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
                    // Stop is read only after each sleep, and the do-while runs at least once, so
                    // stopping can take up to one sleep slice.
                    Thread.Sleep(SLEEP_TIME_SLICE);

                    if (DateTime.UtcNow.Subtract(LastHeartBeat) >= HEARTBEAT_TIME_SLICE)
                    {
                        try
                        {
                            Logger.Write("Sending heartbeat");

                            TelemetryEngine.SendHeartbeat(DateTime.UtcNow);
                        }
                        catch (Exception ex)
                        {
                            Logger.WriteException("while sending heartbeat", ex);
                        }

                        // This is updated even when the send failed, so a failed heartbeat is not
                        // retried until the next full slice.
                        LastHeartBeat = DateTime.UtcNow;
                    }
                } while (!Stop);

                Logger.Write("Stopping heartbeat");
            }
            catch (ThreadAbortException)
            {
                Stop = true;
            }
            catch (Exception ex)
            {
                Logger.WriteException("while starting to monitor for sending heartbeats", ex);
            }
        }
    }
}
