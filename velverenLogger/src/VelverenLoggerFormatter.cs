using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Text;
using Microsoft.Extensions.Logging;
using System.Globalization;
using System.Threading;

namespace velveren.Logger
{
    /// <summary>
    /// Provides formatting logic for log messages.
    /// </summary>
    public sealed class VelverenLoggerFormatter
    {
        /// <summary>
        /// Formats an NT event log message with the given state, exception, and service name.
        /// </summary>
        /// <typeparam name="TState">The type of the state parameter.</typeparam>
        /// <param name="state">The state parameter containing the log message.</param>
        /// <param name="exception">The optional exception associated with the log message.</param>
        /// <param name="serviceName">The name of the service.</param>
        /// <param name="kbUrl">The optional URL referring to documentation related to the log message.</param>
        /// <param name="logLevel">The log level of the message</param>
        /// <returns>The formatted log message.</returns>
        public string FormatEventLogMessage<TState>(TState state, Exception exception, string serviceName, string kbUrl = "", LogLevel logLevel = LogLevel.Information)
        {
            // A null state becomes empty text, so the message can start directly with "
            // Exception:".
            var message = state?.ToString() ?? string.Empty;

            // If an exception was also passed in as a parameter, we'll report it as well
            if (exception != null)
            {
                if (exception is AggregateException aggregateException)
                {
                    // Flatten unwraps nested AggregateExceptions, so each leaf exception gets its
                    // own "--->" line with its message, full type name and HResult.
                    var innerExceptions = aggregateException.Flatten().InnerExceptions;

                    // Create one string with all exception properties
                    var exceptionDetails = innerExceptions.Aggregate(string.Empty,
                        (current, innerException) =>
                            current + $"{System.Environment.NewLine}---> {innerException.Message} " +
                            GetExceptionTypeFullName(innerException) +
                            " HResult: " + innerException.HResult);

                    message += $" Exception: {aggregateException.Message}. Details: {exceptionDetails} {(!string.IsNullOrWhiteSpace(kbUrl) ? ". Please see kb: " + kbUrl : "")}";
                }
                else
                {
                    // Only the innermost exception's message is reported. Messages of the
                    // exceptions wrapping it are dropped.
                    var baseException = exception.GetBaseException();
                    message += $" Exception: {baseException.Message}. {(!string.IsNullOrWhiteSpace(kbUrl) ? ". Please see kb: " + kbUrl : "")}";
                }
            }

            return message;
        }

        /// <summary>
        /// Formats a message for file log with CMTrace.exe compatible.
        /// </summary>
        public string FormatMessage<TState>(TState state, Exception exception, string serviceName, string kbUrl = "", LogLevel logLevel = LogLevel.Information, IReadOnlyList<KeyValuePair<string, string>> scopeProperties = null)
        {
            // This is local time, not UTC. Invariant culture matters because ':' in a custom
            // format is the culture's time separator, and the calendar would otherwise follow the
            // culture too.
            DateTime timestamp = DateTime.Now;

            // Time and Date in cmtrace format
            string time = timestamp.ToString("HH:mm:ss.ffffff", CultureInfo.InvariantCulture);
            string date = timestamp.ToString("MM-dd-yyyy", CultureInfo.InvariantCulture);

            // Thread ID and name (cmtrace expects Thread id)
            int threadId = Environment.CurrentManagedThreadId;
            // Unnamed threads have a null name, and the name is then left out of the component
            // attribute.
            string threadName = Thread.CurrentThread.Name;

            // Log message
            string logMessage = state?.ToString() ?? string.Empty;

            // If an exception was also passed in as a parameter, we'll report it as well
            if (exception != null)
            {

                if (exception is AggregateException aggregateException)
                {
                    var innerExceptions = aggregateException.Flatten().InnerExceptions;

                    // Create one string with all exception properties
                    var exceptionDetails = innerExceptions.Aggregate(string.Empty,
                        (current, innerException) =>
                            current + $"{Environment.NewLine}---> {innerException.Message} " +
                            GetExceptionTypeFullName(innerException) +
                            " HResult: " + innerException.HResult);

                    logMessage = $"An exception occurred {logMessage}. Exception: {aggregateException.Message}. Details: {exceptionDetails} {(!string.IsNullOrWhiteSpace(kbUrl) ? ". Please see kb: " + kbUrl : "")}";
                }
                else
                {
                    var baseException = exception.GetBaseException();
                    // Example: state "Copy" with IOException "Disk full" gives "An exception
                    // occurred Copy. Exception: Disk full. ".
                    logMessage = $"An exception occurred {logMessage}. Exception: {baseException.Message}. {(!string.IsNullOrWhiteSpace(kbUrl) ? ". Please see kb: " + kbUrl : "")}";
                }
            }
            StringBuilder stringBuilder = new StringBuilder();
            // The component attribute is left open here so the optional thread name lands inside
            // it. The closing quote is written together with the context attribute below.
            stringBuilder.Append($"<![LOG[{logMessage}]LOG]!><time=\"{time}\" date=\"{date}\" component=\"{serviceName}");
            if (!string.IsNullOrEmpty(threadName))
            {
                stringBuilder.Append($" [{threadName}]");
            }

            // Join the scope properties into the context
            string scopedProperties = string.Empty;
            // Scope pairs are joined as "CorrelationId=42; Job=7". A null or empty list leaves
            // context="".
            if (scopeProperties != null && scopeProperties.Count > 0)
            {
                scopedProperties = string.Join("; ",
                        scopeProperties.Select(p => $"{p.Key}={p.Value}"));
            }

            // Trace, Debug, Information, None and unknown levels all give type 1, because Debug
            // and Information share the value 1. Warning gives 2, and Error and Critical give 3.
            VelverenLogLevel logLevelValue;
            switch (logLevel)
            {
                case LogLevel.Trace:
                    logLevelValue = VelverenLogLevel.Debug;
                    break;
                case LogLevel.Debug:
                    logLevelValue = VelverenLogLevel.Debug;
                    break;
                case LogLevel.Information:
                    logLevelValue = VelverenLogLevel.Debug;
                    break;
                case LogLevel.Warning:
                    logLevelValue = VelverenLogLevel.Warning;
                    break;
                case LogLevel.Error:
                    logLevelValue = VelverenLogLevel.Error;
                    break;
                case LogLevel.Critical:
                    logLevelValue = VelverenLogLevel.Error;
                    break;
                case LogLevel.None:
                    logLevelValue = VelverenLogLevel.Debug;
                    break;
                default:
                    logLevelValue = VelverenLogLevel.Debug;
                    break;
            }

            // The thread id is the managed id, not the OS id, and file is always empty. Example
            // tail: component="Svc [Worker]" context="Job=7" type="2" thread="12" file="">.
            stringBuilder.Append($"\" context=\"{scopedProperties}\" type=\"{(int)logLevelValue}\" thread=\"{threadId}\" file=\"\">");
            return stringBuilder.ToString();
        }

        /// <summary>
        /// Formats a message for console log.
        /// </summary>
        internal string FormatConsoleMessage<TState>(TState state, Exception exception, string serviceName, string kbUrl = "", LogLevel logLevel = LogLevel.Information, IReadOnlyList<KeyValuePair<string, string>> scopeProperties = null)
        {
            DateTime timestamp = DateTime.Now;
            string timestampString = timestamp.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);

            // None and any unknown level print as INF.
            string logLevelString = logLevel switch
            {
                LogLevel.Trace => "TRC",
                LogLevel.Debug => "DBG",
                LogLevel.Information => "INF",
                LogLevel.Warning => "WRN",
                LogLevel.Error => "ERR",
                LogLevel.Critical => "CRT",
                _ => "INF"
            };

            string s = state?.ToString() ?? string.Empty;

            if (exception != null)
            {
                // Console details list the message and type for each leaf exception, without
                // HResult.
                if (exception is AggregateException aggregateException)
                {
                    var innerExceptions = aggregateException.Flatten().InnerExceptions;

                    // Create one string with all exception properties
                    var exceptionDetails = innerExceptions.Aggregate(string.Empty,
                        (current, innerException) =>
                            current + System.Environment.NewLine +
                            "  ---> " + innerException.Message + " " +
                            GetExceptionTypeFullName(innerException));

                    s += $" Exception: {aggregateException.Message}. Details: {exceptionDetails}";
                }
                else
                {
                    var baseException = exception.GetBaseException();
                    s += $" Exception: {baseException.Message} {GetExceptionTypeFullName(baseException)}";
                }

                // The kb link is appended only when an exception is present.
                if (!string.IsNullOrWhiteSpace(kbUrl))
                {
                    s += $" Please see kb: {kbUrl}";
                }
            }

            var sb = new StringBuilder();

            // Format: [Timestamp Level] ServiceName: Message
            sb.Append($"[{timestampString} {logLevelString}] {serviceName}: {s}");

            // Scope pairs are appended as " (CorrelationId=42, Job=7)".
            if (scopeProperties != null && scopeProperties.Count > 0)
            {
                sb.Append($" ({string.Join(", ", scopeProperties.Select(p => $"{p.Key}={p.Value}"))})");
            }

            return sb.ToString();
        }

        /// <summary>
        /// Example: "[System.IO.IOException]".
        /// </summary>
        private string GetExceptionTypeFullName(Exception ex) => $"[{ex.GetType().FullName}]";

        /// <summary>
        /// Values are cast to int for the type attribute. Debug and Information are equal, so
        /// converting 1 back to a name may give either.
        /// </summary>
        private enum VelverenLogLevel
        {
            Debug = 1,
            Information = 1,
            Warning = 2,
            Error = 3
        }
    }
}
