using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using Microsoft.Extensions.Logging;

namespace velveren.Logger
{
    /// <summary>
    /// Routes messages at or above the configured minimum severity to a per-service log file,
    /// optionally to the console, and Error or Critical messages also to the shared base log.
    /// Configuration is read through the delegate on every access, so changes take effect on the
    /// next message.
    /// </summary>
    public class VelverenLogger : ILogger
    {
        #region Members & Properties

        /// <summary>
        /// Megabyte multiplier for MaxLogFileSize. For example, 10 MB gives 10 * 1048576 = 10485760
        /// bytes.
        /// </summary>
        private const int _oneMegaByte = 1048576;

        /// <summary>
        /// File name, without extension, of the shared base log that collects Error and Critical
        /// entries from every logger.
        /// </summary>
        private const string _baseLogName = "RallaTix";

        /// <summary>
        /// Lock object for serializing console output
        /// </summary>
        private static readonly object _consoleLock = new object();

        /// <summary>
        /// Async-local storage for scope stack (propagates across async/await)
        /// </summary>
        private static readonly AsyncLocal<ScopeStack> _scopeStack = new AsyncLocal<ScopeStack>();

        /// <summary>
        /// MESSAGE FORMATTER
        /// </summary> 
        private static readonly VelverenLoggerFormatter _formatter = new VelverenLoggerFormatter();

        /// <summary>
        /// INTERNAL DELEGATE TO ACQUIRE CURRENT CONFIGURATION VALUES
        /// </summary> 
        private readonly Func<VelverenLoggerConfiguration> _getCurrentConfig;

        /// <summary>
        /// SANITIZED NAME OF CURRENT SERVICE
        /// </summary>
        private string ServiceName { get; set; }

        /// <summary>
        /// Log path
        /// </summary>
        private string LogPath
        {
            get
            {
                // The delegate is called twice here, so a configuration swap between the two calls
                // could mix values.
                var path = string.IsNullOrWhiteSpace(_getCurrentConfig().LogPath) ? Directory.GetCurrentDirectory() : _getCurrentConfig().LogPath;
                // Appends "Logs" unless the path already ends in it, ignoring case and trailing
                // separators. For example, "C:\App" becomes "C:\App\Logs", while "C:\App\logs\" is
                // left as it is.
                if (!path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar).EndsWith("Logs", StringComparison.OrdinalIgnoreCase))
                {
                    return Path.Combine(path, "Logs");
                }
                return path;
            }
        }

        /// <summary>
        /// Log name
        /// </summary>
        private string LogName
        {
            get
            {
                var config = _getCurrentConfig();
                // When split is on, each service writes to its own file, for example
                // "RallaTix-MyService".
                if (config.SplitLogByService)
                {
                    // Append service name to log file name
                    return config.LogName + "-" + ServiceName;
                }
                return config.LogName;
            }
        }

        /// <summary>
        /// Event Log Source
        /// </summary>
        private string EventLogSource
        {
            get
            {
                var config = _getCurrentConfig();
                // When split is on, the event source is also per service. Each source has to be
                // registered before entries can be written to it.
                if (config.SplitLogByService)
                {
                    // Append service name to event source
                    return config.EventLogSource + "-" + ServiceName;
                }
                return config.EventLogSource;
            }
        }

        /// <summary>
        /// Determines whether log is written to console
        /// </summary>
        private bool EnableConsoleOutput
        {
            get
            {
                return _getCurrentConfig().EnableConsoleOutput;
            }
        }

        /// <summary>
        /// Determines whether log is appended to base log
        /// </summary>
        private bool EnableBaseLog
        {
            get
            {
                return _getCurrentConfig().EnableBaseLog;
            }
        }

        /// <summary>
        /// Event log name
        /// </summary>
        private string EventLogName
        {
            get
            {
                return _getCurrentConfig().EventLogName;
            }
        }

        /// <summary>
        /// Maximum file size
        /// </summary>
        private int MaximumFileSize
        {
            get
            {
                return _getCurrentConfig().MaxLogFileSize;
            }
        }

        /// <summary>
        /// Maximum count of log files
        /// </summary>
        private int MaximumLogCount
        {
            get
            {
                return _getCurrentConfig().MaxLogFileCount;
            }
        }

        /// <summary>
        /// Minimum severity
        /// </summary>
        private LogLevel MinimumSeverity
        {
            get
            {
                return _getCurrentConfig().MinimumSeverity;
            }
        }

        /// <summary>
        /// Full path of log file
        /// </summary>
        public string FullPath
        {
            get
            {
                return Path.Combine(LogPath, LogName + ".log");
            }
        }

        /// <summary>
        /// Full path of base log file
        /// </summary>
        private string BaseLogFullPath
        {
            get
            {
                return Path.Combine(LogPath, _baseLogName + ".log");
            }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// The name is sanitized once here, so ServiceName is always a valid, non-empty file name
        /// fragment.
        /// </summary>
        public VelverenLogger(string name, Func<VelverenLoggerConfiguration> getCurrentConfig)
        {
            _getCurrentConfig = getCurrentConfig;
            ServiceName = SanitizeFileName(name);
        }
        #endregion

        #region Scope Support

        /// <summary>
        /// Represents a scope entry in the scope stack
        /// </summary>
        private sealed class ScopeStack
        {
            public object State { get; }
            public ScopeStack Parent { get; }

            public ScopeStack(object state, ScopeStack parent)
            {
                State = state;
                Parent = parent;
            }
        }

        private sealed class ScopeDisposable : IDisposable
        {
            private Action _disposeAction;

            public ScopeDisposable(Action disposeAction)
            {
                _disposeAction = disposeAction;
            }

            /// <summary>
            /// Clears the action before invoking it, so calling Dispose a second time does nothing.
            /// </summary>
            public void Dispose()
            {
                var action = _disposeAction;
                _disposeAction = null;
                action?.Invoke();
            }
        }

        /// <summary>
        /// Scopes form an immutable linked list held in an AsyncLocal. Pushing a scope in one async
        /// flow never changes the stack that another flow sees.
        /// </summary>
        public IDisposable BeginScope<TState>(TState state)
        {
            // Capture the current scope stack before pushing
            var previousStack = _scopeStack.Value;

            // Push new scope onto the stack
            _scopeStack.Value = new ScopeStack(state, previousStack);

            // Return disposable to restore previous scope
            return new ScopeDisposable(() =>
            {
                // Pops relative to the current value rather than the captured previous stack. If
                // scopes are disposed out of order, this removes whichever scope is on top.
                _scopeStack.Value = _scopeStack.Value?.Parent;
            });
        }

        /// <summary>
        /// Gets properties from all active scopes
        /// </summary>
        internal IReadOnlyList<KeyValuePair<string, string>> GetScopeProperties()
        {
            var properties = new List<KeyValuePair<string, string>>();
            var current = _scopeStack.Value;

            while (current != null)
            {
                // Structured state contributes one entry per key, with null values written as
                // empty strings. Any other non-null state becomes a single "Scope" entry. Null
                // state is skipped.
                if (current.State is IEnumerable<KeyValuePair<string, object>> scopeProperties)
                {
                    foreach (var kvp in scopeProperties)
                    {
                        properties.Add(new KeyValuePair<string, string>(kvp.Key, kvp.Value?.ToString() ?? string.Empty));
                    }
                }
                else if (current.State != null)
                {
                    properties.Add(new KeyValuePair<string, string>("Scope", current.State.ToString() ?? string.Empty));
                }

                current = current.Parent;
            }

            // Reverse to get outer-to-inner order
            properties.Reverse();

            return properties;
        }
        #endregion

        #region IDisposable Members

        public void Dispose()
        {
        }

        #endregion

        #region ILogger Members

        public bool IsEnabled(LogLevel logLevel)
        {
            return logLevel >= MinimumSeverity;
        }

        public void Log<TState>(LogLevel logLevel, EventId eventId, TState state,
            Exception exception, Func<TState, Exception, string> formatter)
        {
            if (!IsEnabled(logLevel))
            {
                return;
            }

            // Framework callers supply no knowledge-base link, and the supplied formatter delegate
            // is not used.
            string kbUrl = null;
            Log(logLevel, state, exception, kbUrl);
        }

        /// <summary>
        /// Logging for system administrators  
        /// </summary>
        public void Log<TState>(EventLogEntryType eventLogEntryType, EventId eventId, TState state, Exception exception)
        {
            // Writes straight to the event log without checking severity. The severity is fixed at
            // Information, and the event log entry type is passed separately.
            string text = _formatter.FormatEventLogMessage(state, exception, ServiceName, "", LogLevel.Information);
            WriteEventLogEntry(text, eventLogEntryType, eventId);
        }
        #endregion

        #region Log VelverenLibrary Stuff

        public void Log<TState>(LogLevel logLevel, TState state, Exception exception = null, string kbUrl = null)
        {
            if (!IsEnabled(logLevel))
            {
                return;
            }

            // Get scope properties from current async context
            var scopeProperties = GetScopeProperties();

            // Always prepare file/eventlog formatted message
            string logText = _formatter.FormatMessage(state, exception, ServiceName, kbUrl, logLevel, scopeProperties);

            // Prepare console message only when console output is enabled (no string.Format unless needed)
            string consoleText = EnableConsoleOutput
                ? _formatter.FormatConsoleMessage(state, exception, ServiceName, kbUrl, logLevel, scopeProperties)
                : null;

            WriteLogEntry(logText, logLevel, consoleText);
        }

        #endregion

        #region Logging

        private void WriteEventLogEntry(string text, EventLogEntryType level, EventId eventId)
        {
            try
            {
                // Checking for and creating an event source usually needs administrative rights.
                // Any failure is swallowed below, so the entry is then lost silently.
                if (!EventLog.SourceExists(EventLogSource))
                {
                    EventLog.CreateEventSource(EventLogSource, EventLogName);
                    using (var log = new EventLog(EventLogName))
                    {
                        // Sets a 20480 KB (20 MB) size cap, applied only when the source is first
                        // created.
                        log.MaximumKilobytes = 20480; // 20 MB
                    }
                }
                EventLog.WriteEntry(EventLogSource, text, level, eventId.Id);
            }
            catch (Exception)
            {
                // Swallow to prevent logging failures from crashing the service
            }
        }

        /// <summary>
        /// Only use for critical exceptions
        /// </summary>
        /// <param name="text"></param>
        private void WriteGenericFailureEventLog(string text)
        {
            WriteEventLogEntry(text, EventLogEntryType.Error, new EventId(9001, "Generic Failure"));
        }

        /// <summary>
        /// Writes a message to a log file. 
        /// </summary>
        private void WriteLogEntry(string text, LogLevel logLevel, string consoleText = null)
        {
            // Skip if below minimum severity
            if (logLevel < MinimumSeverity)
            {
                return;
            }

            // Write formatted text to console (reusing already-computed formatted message)
            if (EnableConsoleOutput && consoleText != null)
            {
                WriteConsoleEntry(consoleText, logLevel);
            }

            // Append to specific log file. VelverenLogFileSink serializes the write off the caller's thread.
            WriteToFile(FullPath, text);

            if (EnableBaseLog)
            {
                if (logLevel == LogLevel.Error || logLevel == LogLevel.Critical)
                {
                    // Skips the base log when the service log already is the base log, for example
                    // when LogName is "RallaTix" and split is off. Without this check the same
                    // entry would be written twice.
                    if (!string.Equals(FullPath, BaseLogFullPath, StringComparison.OrdinalIgnoreCase))
                    {
                        WriteToFile(BaseLogFullPath, text);
                    }
                }
            }
        }

        /// <summary>Schedules a line write for the global log sink (see <see cref="VelverenLogFileSink"/>).</summary>
        private void WriteToFile(string fullPath, string text)
        {
            // The size is cast to long before multiplying, so large MB values do not overflow an
            // int. A value of 0 gives 0, which the sink treats as no size limit.
            long maxBytes = MaximumFileSize * (long)_oneMegaByte;
            VelverenLogFileSink.Enqueue(fullPath, text, maxBytes, MaximumLogCount);
        }

        /// <summary>
        /// Writes text to console with severity-based coloring. Thread-safe with lock.
        /// </summary>
        private static void WriteConsoleEntry(string text, LogLevel logLevel)
        {
            try
            {
                lock (_consoleLock)
                {
                    var originalColor = Console.ForegroundColor;
                    // Changes the foreground color under the lock and restores it afterwards, so
                    // concurrent writers do not leave the wrong color behind.
                    Console.ForegroundColor = logLevel switch
                    {
                        LogLevel.Trace => ConsoleColor.DarkGray,
                        LogLevel.Debug => ConsoleColor.Gray,
                        LogLevel.Information => ConsoleColor.White,
                        LogLevel.Warning => ConsoleColor.Yellow,
                        LogLevel.Error => ConsoleColor.Red,
                        LogLevel.Critical => ConsoleColor.DarkRed,
                        _ => ConsoleColor.White
                    };

                    // Error and Critical route to Error stream, all others to Out stream
                    if (logLevel >= LogLevel.Error)
                    {
                        Console.Error.WriteLine(text);
                    }
                    else
                    {
                        Console.WriteLine(text);
                    }

                    Console.ForegroundColor = originalColor;
                }
            }
            catch
            {
                // Swallow console errors (detached, piped, headless environments)
            }
        }

        /// <summary>
        /// Sanitize file name by replacing invalid characters with underscore.
        /// </summary>
        private static string SanitizeFileName(string name)
        {
            var invalidChars = Path.GetInvalidFileNameChars();
            // Replaces each character that is invalid in a file name with '_'. If the result is
            // empty or whitespace, "DefaultService" is used instead. A null name throws here.
            var sanitized = new string(name.Select(ch => invalidChars.Contains(ch) ? '_' : ch).ToArray()).Trim();
            return string.IsNullOrWhiteSpace(sanitized) ? "DefaultService" : sanitized;
        }
        #endregion
    }
}
