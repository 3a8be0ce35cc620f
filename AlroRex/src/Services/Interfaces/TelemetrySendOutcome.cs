/*
 * Names the three results a telemetry send can report to callers.
 */
namespace AlroRex.Services.Interfaces
{
    public enum TelemetrySendOutcome
    {
        Accepted,
        TransientFailure,
        Rejected
    }
}
