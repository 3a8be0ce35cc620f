/*
 * Triggers each kind of usage or telemetry send on demand. Each call returns a
 * UsageDebugSendResult describing that one send.
 */
using AlroRex.ConfigApi.DTOs;
using System.Threading.Tasks;

namespace AlroRex.ConfigApi.Client.Interfaces;

public interface IUsageDebugClient
{
    Task<UsageDebugSendResult> SendUsageDataAsync();
    Task<UsageDebugSendResult> SendPostSyncTelemetryAsync();
    Task<UsageDebugSendResult> SendEnvironmentTelemetryAsync();
    Task<UsageDebugSendResult> SendRemoteUiTelemetryAsync();
    Task<UsageDebugSendResult> SendHeartbeatAsync();
}
