/*
 * Reports whether the service runs on a named server, when checked (UTC), and the WSUS
 * administration tools install state with messages.
 */
namespace AlroRex.ConfigApi.DTOs;

using System;

public sealed class ServiceStatusDto
{
    public bool IsRunning { get; set; }
    public string ServerName { get; set; }
    public DateTime TimestampUtc { get; set; }
    public string WsusAdministrationToolsErrorMessage { get; set; }
    public bool WsusAdministrationToolsInstalled { get; set; }
    public string WsusAdministrationToolsWarningMessage { get; set; }
}
