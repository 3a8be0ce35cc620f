using System.IO;
using Microsoft.Extensions.Logging;

namespace velveren.Logger
{
    public sealed class VelverenLoggerConfiguration
    {
        public VelverenLoggerConfiguration()
        {
            EnableConsoleOutput = false;
            // On by default, so Error and Critical entries are also written to the shared base log
            // unless this is turned off.
            EnableBaseLog = true; // Default to enabled for backward compatibility
            EventLogName = "RallaTix";
            EventLogSource = "RallaTix";
            LogName = "RallaTix";
            // Resolved when the configuration object is created, not when each message is logged.
            // The logger appends "Logs" to this path.
            LogPath = Directory.GetCurrentDirectory();
            MinimumSeverity = LogLevel.Information;
            // Measured in megabytes. The default of 10 rotates files at about 10485760 bytes. A
            // value of 0 turns off size rotation.
            MaxLogFileSize = 10; // Size in MB
            // Counts only the rotated, timestamped files. The active log file is not included in
            // this limit.
            MaxLogFileCount = 10;
            SplitLogByService = false;
        }

        /// <summary>
        /// Determines whether console output is enabled.
        /// Default: false
        /// </summary>
        public bool EnableConsoleOutput { get; set; }

        /// <summary>
        /// Determines whether base log file (RallaTix.log) is written.
        /// Default: true
        /// </summary>
        public bool EnableBaseLog { get; set; }

        /// <summary>
        /// Name of Windows Event Log
        /// </summary>
        public string EventLogName { get; set; }

        /// <summary>
        /// Source identifier for Windows Event Log entries (display may vary in console/MMC).
        /// </summary>
        public string EventLogSource { get; set; }

        /// <summary>
        /// File name of log file to write (without extension).
        /// When SplitLogByService is true, service name is appended.
        /// </summary>
        public string LogName { get; set; }

        /// <summary>
        /// Path of log files
        /// </summary>
        public string LogPath { get; set; }

        /// <summary>
        /// Maximum count of log files to retain. Older files are deleted.
        /// </summary>
        public int MaxLogFileCount { get; set; }

        /// <summary>
        /// Maximum size of single log file in megabytes. Set to 0 for unlimited.
        /// </summary>
        public int MaxLogFileSize { get; set; }

        /// <summary>
        /// Minimum severity level to log. Messages below this level are discarded.
        /// Default: Information (compatible with many scenarios)
        /// </summary>
        public LogLevel MinimumSeverity { get; set; }

        /// <summary>
        /// Determines whether log file name includes service name.
        /// When true: Example-MyService.log instead of Example.log
        /// </summary>
        public bool SplitLogByService { get; set; }
    }
}
