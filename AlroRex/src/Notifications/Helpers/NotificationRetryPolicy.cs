using System;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Net.Mail;
using System.Threading;
using System.Threading.Tasks;
using Polly;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Notifications.Helpers;

/// <summary>
/// <para>Retry policy used by the notification delivery channels (Slack, Teams, Email).</para>
/// <para>Transient failures (throttling, network / server errors) are retried with exponential backoff,
/// while permanent failures (bad credentials, malformed payloads, etc.) are not.</para>
/// </summary>
public static class NotificationRetryPolicy
{
    /// <summary>
    /// Maximum number of retries (in addition to the initial attempt) used by the delivery channels.
    /// </summary>
    public const int MaxRetries = 4;

    /// <summary>
    /// Upper bound for any computed / honored delay. Protects against an unbounded <c>Retry-After</c>
    /// value from a remote service.
    /// </summary>
    public static readonly TimeSpan MaxRetryAfterDelay = TimeSpan.FromMinutes(5);

    private static readonly string[] TransientStatusTokens = new[]
    {
        "429",
        "RequestTimeout",
        "TooManyRequests",
        "InternalServerError",
        "BadGateway",
        "ServiceUnavailable",
        "GatewayTimeout",
    };

    private static readonly string[] StatusCodeNames = Enum.GetNames(typeof(HttpStatusCode));

    /// <summary>
    /// Determines whether an exception represents a transient failure that is worth retrying.
    /// </summary>
    public static bool IsTransient(Exception ex)
    {
        // Null is reached through a missing InnerException and ends the recursion as not
        // transient.
        if (ex is null)
            return false;

        // Unwrap aggregates produced by async operations / HTTP timeouts.
        if (ex is AggregateException aggregate)
            return aggregate.Flatten().InnerExceptions.Any(IsTransient);

        // Explicit throttling from the remote service.
        if (ex is TooManyRequestsException)
            return true;

        // Recipient-side permanent failure - retrying will not help.
        if (ex is SmtpFailedRecipientException)
            return false;

        // General SMTP client failure. The StatusCode tells us whether the service asked us to
        // retry later (e.g. 450/451/452) or rejected the message outright (e.g. 550/553).
        if (ex is SmtpException smtp)
            return IsTransientSmtpStatus(smtp.StatusCode);

        // HTTP transport failures are transient unless the message names a non-transient status.
        if (ex is HttpRequestException httpEx)
            return IsTransientHttpMessage(httpEx.Message) || IsTransient(httpEx.InnerException);

        if (ex is WebException || ex is System.IO.IOException || ex is TimeoutException)
            return true;

        // This includes TaskCanceledException from HttpClient timeouts; the async policy still
        // stops once its own token is cancelled.
        if (ex is OperationCanceledException)
            return true;

        return false;
    }

    /// <summary>
    /// Exponential backoff with honest handling of <see cref="TooManyRequestsException.RetryAfter"/>.
    /// </summary>
    public static TimeSpan GetDelay(int retryAttempt, Exception ex)
    {
        if (ex is TooManyRequestsException throttled &&
            throttled.RetryAfter is { } retryAfter &&
            retryAfter > TimeSpan.Zero)
        {
            // Capped at five minutes so one reply cannot stall delivery for long.
            return retryAfter > MaxRetryAfterDelay ? MaxRetryAfterDelay : retryAfter;
        }

        // Attempt 1 gives 2 s, 2 gives 4 s, 4 gives 16 s; attempts below 1 still wait 2 s.
        return TimeSpan.FromSeconds(Math.Pow(2, Math.Max(1, retryAttempt)));
    }

    /// <summary>
    /// Creates a synchronous <c>WaitAndRetry</c> policy suitable for wrapping blocking calls.
    /// </summary>
    public static ISyncPolicy CreateSyncPolicy(
        VelverenLogger logger,
        string channel,
        Func<int, Exception, TimeSpan> delayProvider = null)
    {
        var delay = delayProvider ?? GetDelay;

        // Only transient failures are retried, at most MaxRetries times after the first try;
        // others are rethrown at once.
        return Policy.Handle<Exception>(IsTransient)
            .WaitAndRetry(
                MaxRetries,
                (attempt, ex, _) => delay(attempt, ex),
                (ex, wait, attempt, _) => LogRetry(logger, channel, ex, wait, attempt));
    }

    /// <summary>
    /// Creates an asynchronous <c>WaitAndRetryAsync</c> policy suitable for wrapping awaitable calls.
    /// Nothing is retried once cancellation has been requested.
    /// </summary>
    public static IAsyncPolicy CreateAsyncPolicy(
        VelverenLogger logger,
        string channel,
        CancellationToken cancellationToken,
        Func<int, Exception, TimeSpan> delayProvider = null)
    {
        var delay = delayProvider ?? GetDelay;

        // Checking the token first keeps a cancelled send from being retried as a timeout.
        return Policy.Handle<Exception>(ex => !cancellationToken.IsCancellationRequested && IsTransient(ex))
            .WaitAndRetryAsync(
                MaxRetries,
                (attempt, ex, _) => delay(attempt, ex),
                (ex, wait, attempt, _) =>
                {
                    LogRetry(logger, channel, ex, wait, attempt);
                    return Task.CompletedTask;
                });
    }

    private static void LogRetry(
        VelverenLogger logger,
        string channel,
        Exception ex,
        TimeSpan wait,
        int attempt)
    {
        // A null logger only turns off the warning; retries still happen.
        if (logger is null)
            return;

        logger.LogWarning(
            $"Transient failure sending notification via {channel} ({ex.GetType().Name}: {ex.Message}). Retry {attempt}/{MaxRetries} in {wait}.");
    }

    private static bool IsTransientSmtpStatus(SmtpStatusCode status)
    {
        // These codes are the 4xx "try again later" class; every other code, including 5xx
        // rejections, is permanent.
        return status switch
        {
            SmtpStatusCode.ServiceClosingTransmissionChannel => true,
            SmtpStatusCode.GeneralFailure => true,
            SmtpStatusCode.ServiceNotAvailable => true,
            SmtpStatusCode.MailboxBusy => true,
            SmtpStatusCode.LocalErrorInProcessing => true,
            SmtpStatusCode.InsufficientStorage => true,
            _ => false,
        };
    }

    private static bool IsTransientHttpMessage(string message)
    {
        // An empty message names no status, so it is treated as a plain transport failure.
        if (string.IsNullOrEmpty(message))
            return true;

        // Throttling and server-error tokens win before the enum-name check, so
        // "ServiceUnavailable" stays transient.
        if (TransientStatusTokens.Any(token => message.IndexOf(token, StringComparison.OrdinalIgnoreCase) >= 0))
            return true;

        var words = message.Split(new[] { ' ', ':', '-', ',', '.', '(', ')', '\'', '"' }, StringSplitOptions.RemoveEmptyEntries);

        // Any other HttpStatusCode name in the message, such as NotFound or Unauthorized, marks
        // the failure permanent; words of two letters or fewer are ignored and matching is
        // case-sensitive.
        if (words.Any(word => word.Length > 2 && StatusCodeNames.Contains(word, StringComparer.Ordinal)))
            return false;

        return true;
    }
}
