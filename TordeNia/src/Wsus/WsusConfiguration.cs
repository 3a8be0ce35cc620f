using System;

namespace TordeNia.Wsus;

/// <summary>
/// Represents the WSUS server configuration.
/// </summary>
public class WsusConfiguration
{
    /// <summary>
    /// Gets or sets the port number of the WSUS server.
    /// </summary>
    public int Port { get; set; }

    /// <summary>
    /// Gets or sets the name of the WSUS server.
    /// </summary>
    public string ServerName { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the server uses an external SQL database.
    /// </summary>
    public bool UseExternalSql { get; set; }

    /// <summary>
    /// Gets or sets a value indicating whether the server uses SSL.
    /// </summary>
    public bool UseSSL { get; set; }

    /// <summary>
    /// Gets or sets the version of the WSUS server.
    /// </summary>
    public Version? WsusVersion { get; set; }

    /// <summary>
    /// Gets the endpoint URL for the WSUS server.
    /// </summary>
    public string ServerUrl => $"{(UseSSL ? "https" : "http")}://{ServerName}:{Port}/ApiRemoting30/WebService.asmx";

    /// <summary>
    /// Flag indicating the current install is using the Windows Internal Database vs a remote instance.
    /// </summary>
    public bool IsUsingWindowsInternalDatabase { get; set; }

    /// <summary>
    /// Gets or sets the SQL server instance for the WID, this will be the same as <see cref="ServerName"/>
    /// when using the WID.
    /// </summary>
    public string DatabaseServerName { get; set; }

    /// <summary>
    /// Gets or sets the configured WSUS database name.
    /// </summary>
    public string DatabaseName { get; set; }
}
