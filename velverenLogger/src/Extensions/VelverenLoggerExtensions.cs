using System;
using System.Collections.Generic;
using System.Diagnostics;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.DependencyInjection.Extensions;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Configuration;

namespace velveren.Logger.Extensions
{
    /// <summary>
    /// Extensions for setting up Velveren logging services in an ILoggerFactory.
    /// </summary>
    public static class VelverenLoggerExtensions
    {
        /// <summary>
        /// The property name used for correlation id in scopes.
        /// </summary>
        public const string CorrelationIdPropertyName = "CorrelationId";

        /// <summary>
        /// Adds the VelverenLogger services to the required <see cref="ILoggingBuilder"/>.
        /// </summary>
        public static ILoggingBuilder AddVelverenLogger(
            this ILoggingBuilder builder)
        {
            // AddConfiguration lets provider options bind from the logging configuration.
            builder.AddConfiguration();
            builder.Services.AddOptions<VelverenLoggerConfiguration>();

            // TryAddEnumerable keeps a second AddVelverenLogger call from registering the provider
            // twice.
            builder.Services.TryAddEnumerable(ServiceDescriptor
                .Singleton<ILoggerProvider, VelverenLoggerProvider>());

            // Binds the Logging section named by the alias "VelverenLogger" to
            // VelverenLoggerConfiguration, feeding the options monitor the provider subscribes to.
            LoggerProviderOptions.RegisterProviderOptions
                <VelverenLoggerConfiguration, VelverenLoggerProvider>(builder.Services);

            return builder;
        }

        /// <summary>
        /// Begins a new logging scope with a correlation id that will be propagated to all log entries written within the scope.
        /// </summary>
        /// <param name="logger">The logger instance that will host the correlation id scope.</param>
        /// <param name="correlationId">The correlation id to propagate through the logging pipeline.</param>
        /// <returns>A disposable token representing the correlation scope; dispose it to end the scope.</returns>
        public static IDisposable BeginCorrelationScope(this ILogger logger, string correlationId)
        {
            if (logger == null)
            {
                throw new ArgumentNullException(nameof(logger));
            }

            if (string.IsNullOrWhiteSpace(correlationId))
            {
                throw new ArgumentException("Correlation id cannot be null or whitespace.", nameof(correlationId));
            }

            // Dictionary state exposes the id as a key/value pair under CorrelationId, which
            // providers that read scope pairs can pick up.
            var state = new Dictionary<string, object>
            {
                [CorrelationIdPropertyName] = correlationId
            };

            return logger.BeginScope(state);
        }
        
        public static void LogDebug<TState>(this VelverenLogger logger, TState state, Exception exception = null)
        {
            // IsEnabled is checked first, so state is not formatted for disabled levels. This
            // overload passes no kb link.
            if (logger.IsEnabled(LogLevel.Debug))
            {
                logger.Log(LogLevel.Debug, state, exception, null);
            }
        }

        public static void LogError<TState>(this VelverenLogger logger, TState state, Exception exception = null,
            string kbUrl = "")
        {
            if (logger.IsEnabled(LogLevel.Error))
            {
                logger.Log(LogLevel.Error, state, exception, kbUrl);
            }
        }

        public static void LogEvent<TState>(this VelverenLogger logger, TState state, EventLogEntryType level,
            EventId eventId, Exception exception = null)
        {
            // The gate follows the entry type: Error and Warning map to their levels, and any other
            // type is gated at Information.
            if (logger.IsEnabled(level == EventLogEntryType.Error ? LogLevel.Error
                    : level == EventLogEntryType.Warning ? LogLevel.Warning : LogLevel.Information))
            {
                logger.Log(level, eventId, state, exception);
            }
        }

        public static void LogException<TState>(this VelverenLogger logger, TState state, Exception exception,
            string kbUrl = "")
        {
            if (logger.IsEnabled(LogLevel.Error))
            {
                logger.Log(LogLevel.Error, state, exception, kbUrl);
            }
        }

        public static void LogInformation<TState>(this VelverenLogger logger, TState state, Exception exception = null)
        {
            if (logger.IsEnabled(LogLevel.Information))
            {
                logger.Log(LogLevel.Information, state, exception, null);
            }
        }

        public static void LogWarning<TState>(this VelverenLogger logger, TState state, Exception exception = null)
        {
            if (logger.IsEnabled(LogLevel.Warning))
            {
                logger.Log(LogLevel.Warning, state, exception, null);
            }
        }

        /// <summary>
        /// Dispose the returned timer, or call StopPerfTimer, to stop the progress task and write
        /// the finish entry. With the default interval of 0 no progress task runs.
        /// </summary>
        public static VelverenPerfTimerLogger StartPerfTimer(this VelverenLogger logger, string operation,
            int progressLoggingInterval = 0, bool logStart = true, bool logStop = true, bool logProgress = true)
        {
            return new VelverenPerfTimerLogger(logger, operation, progressLoggingInterval, logStart, logStop,
                logProgress);
        }

        public static void StopPerfTimer(this VelverenPerfTimerLogger perfTimerLogger)
        {
            perfTimerLogger.Dispose();
        }

        /// <summary>
        /// Logs a debug message using a message template with named property capture.
        /// </summary>
        /// <param name="logger">The logger instance.</param>
        /// <param name="messageTemplate">The message template with {PropertyName} placeholders.</param>
        /// <param name="args">The values to substitute into the template's placeholders.</param>
        public static void LogDebug(this VelverenLogger logger, string messageTemplate, params object[] args)
        {
            // Template overloads parse the template again on every enabled call and pass on only
            // the rendered text, so no property names are captured. A lone string argument binds
            // here rather than to the generic overload, because a non-generic method wins the tie.
            // As a result, "{{" in plain text becomes "{".
            if (logger.IsEnabled(LogLevel.Debug))
            {
                var template = new VelverenMessageTemplate(messageTemplate);
                var renderedMessage = template.Render(args);
                logger.Log(LogLevel.Debug, renderedMessage, null, null);
            }
        }

        /// <summary>
        /// Logs an informational message using a message template with named property capture.
        /// </summary>
        /// <param name="logger">The logger instance.</param>
        /// <param name="messageTemplate">The message template with {PropertyName} placeholders.</param>
        /// <param name="args">The values to substitute into the template's placeholders.</param>
        public static void LogInformation(this VelverenLogger logger, string messageTemplate, params object[] args)
        {
            if (logger.IsEnabled(LogLevel.Information))
            {
                var template = new VelverenMessageTemplate(messageTemplate);
                var renderedMessage = template.Render(args);
                logger.Log(LogLevel.Information, renderedMessage, null, null);
            }
        }

        /// <summary>
        /// Logs a warning message using a message template with named property capture.
        /// </summary>
        /// <param name="logger">The logger instance.</param>
        /// <param name="messageTemplate">The message template with {PropertyName} placeholders.</param>
        /// <param name="args">The values to substitute into the template's placeholders.</param>
        public static void LogWarning(this VelverenLogger logger, string messageTemplate, params object[] args)
        {
            if (logger.IsEnabled(LogLevel.Warning))
            {
                var template = new VelverenMessageTemplate(messageTemplate);
                var renderedMessage = template.Render(args);
                logger.Log(LogLevel.Warning, renderedMessage, null, null);
            }
        }

        /// <summary>
        /// Logs an error message using a message template with named property capture.
        /// </summary>
        /// <param name="logger">The logger instance.</param>
        /// <param name="messageTemplate">The message template with {PropertyName} placeholders.</param>
        /// <param name="args">The values to substitute into the template's placeholders.</param>
        public static void LogError(this VelverenLogger logger, string messageTemplate, params object[] args)
        {
            if (logger.IsEnabled(LogLevel.Error))
            {
                var template = new VelverenMessageTemplate(messageTemplate);
                var renderedMessage = template.Render(args);
                logger.Log(LogLevel.Error, renderedMessage, null, null);
            }
        }

        /// <summary>
        /// Logs an error message with an exception using a message template with named property capture.
        /// </summary>
        /// <param name="logger">The logger instance.</param>
        /// <param name="exception">The exception associated with the log message.</param>
        /// <param name="messageTemplate">The message template with {PropertyName} placeholders.</param>
        /// <param name="args">The values to substitute into the template's placeholders.</param>
        public static void LogError(this VelverenLogger logger, Exception exception, string messageTemplate, params object[] args)
        {
            // The exception is passed to Log separately. Render never sees it, so it cannot fill a
            // placeholder.
            if (logger.IsEnabled(LogLevel.Error))
            {
                var template = new VelverenMessageTemplate(messageTemplate);
                var renderedMessage = template.Render(args);
                logger.Log(LogLevel.Error, renderedMessage, exception, null);
            }
        }
    }
}
