using System;

namespace AlroRex.Services.Interfaces;

/// <summary>
/// Verifies whether the <c>Update Services Administration Console</c> is installed.
/// Used to gate UI surfaces that depend on the <c>EnableWsusSync</c> value.
/// </summary>
public interface IWsusAdministrationToolsChecker
{
    /// <summary>
    /// Returns <c>true</c> when the WSUS Administration Console is currently installed.
    /// </summary>
    bool AreInstalled();

    /// <summary>
    /// Returns the full structured check result, including which discovery source matched
    /// (or a structured reason string when matched is false).
    /// </summary>
    WsusAdministrationToolsCheckResult Check();
}
