using static PelbeFen.Enums;
using TordeNia.Telemetry;
using System.Threading.Tasks;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// The heartbeat returns an outcome value, while usage sending returns only a success flag.
/// </summary>
public interface IUsageService
{
    Task<TelemetrySendOutcome> SendHeartbeatAsync(System.DateTime heartbeat);

    /// <summary>
    /// Sends the provided publisher usage (includes UI telemetry snapshot) to the center.
    /// </summary>
    Task<bool> SendUsageAsync(PublisherUsage publisherUsage);

    /// <summary>
    /// Sends a full telemetry snapshot (cloud + on-prem) to the center.
    /// </summary>
    Task SendUsageDetailsAsync(PublisherUsage publisherUsage);
}
