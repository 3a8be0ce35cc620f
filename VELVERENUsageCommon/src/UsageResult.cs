using System;
using System.Net;

namespace velveren.usage.common;

/// <summary>
/// What came back from one <c>ReportAsync</c> call — either the usage service's
/// decision or why we couldn't get one.
/// </summary>
public sealed record UsageResult
{
  /// <summary>True if the backend accepted and stored the record. See <see cref="Reason"/> for the accompanying outcome.</summary>
  public bool Success { get; init; }

  /// <summary>The outcome — <see cref="UsageFailureReason.None"/> on success, or why the record wasn't stored.</summary>
  public UsageFailureReason Reason { get; init; }

  /// <summary>The HTTP status code that produced this result; null when there was none.</summary>
  public HttpStatusCode? StatusCode { get; init; }

  /// <summary>The backend-assigned RecordId on success; null on failure.</summary>
  public string? RecordId { get; init; }

  /// <summary>Short description of the failure (e.g. "Rate limited"); null on success.</summary>
  public string? ErrorType { get; init; }

  /// <summary>Error detail; null on success.</summary>
  public string? ErrorMessage { get; init; }

  /// <summary>The raw response body, when one was kept; null otherwise.</summary>
  public string? ResponseBody { get; init; }

  /// <summary>How long to wait before retrying, when known.</summary>
  public TimeSpan? RetryAfter { get; init; }

  /// <summary>What went wrong underneath a <see cref="UsageFailureReason"/> outcome; null on success and on outcomes with no underlying exception.</summary>
  public Exception? Exception { get; init; }

  /// <summary>
  /// Whether <see cref="Reason"/> is a transient condition a caller could retry
  /// later; a caller that needs finer control should switch on <see cref="Reason"/> instead.
  /// </summary>
  public bool IsRetryable => Reason switch
  {
    UsageFailureReason.RateLimited => true,
    UsageFailureReason.ServiceRequestTimeout => true,
    UsageFailureReason.ServiceUnavailable => true,
    UsageFailureReason.ServerError => true,
    UsageFailureReason.NetworkUnreachable => true,
    UsageFailureReason.Timeout => true,
    UsageFailureReason.Offline => true,
    UsageFailureReason.UnexpectedStatusCode => this.StatusCode >= HttpStatusCode.InternalServerError,
    UsageFailureReason.UnexpectedResponse => false,
    UsageFailureReason.Canceled => false,
    UsageFailureReason.MisconfiguredServer => false,
    UsageFailureReason.PayloadTooLarge => false,
    UsageFailureReason.InvalidReport => false,
    UsageFailureReason.ProductNotConfiguredOrInvalidKey => false,
    _ => false,
  };

  /// <summary>
  /// Returns this result when it succeeded; otherwise throws the exception that
  /// matches <see cref="Reason"/>.
  /// </summary>
  public UsageResult EnsureSuccess()
  {
    // A successful result returns unchanged, so calls can be chained on it.
    if (this.Success)
    {
      return this;
    }
    // Reasons not listed here, such as UnexpectedStatusCode, MisconfiguredServer or InvalidData,
    // fall through to UsageServiceResponseException. Only the rejected-report and transport cases
    // pass the underlying exception on as the inner exception. Canceled throws a transport
    // exception even though IsRetryable is false for it.
    UsageException failure = this.Reason switch
    {
      UsageFailureReason.InvalidReport or UsageFailureReason.PayloadTooLarge or UsageFailureReason.PayloadTooDeep or UsageFailureReason.SerializationFailed
        => new UsageReportRejectedException(this, this.Exception),
      UsageFailureReason.NetworkUnreachable or UsageFailureReason.Timeout or UsageFailureReason.Canceled or UsageFailureReason.Offline
        => new UsageTransportException(this, this.Exception),
      UsageFailureReason.ProductNotConfiguredOrInvalidKey
        => new UsageProductNotConfiguredException(this),
      UsageFailureReason.RateLimited
        => new UsageRateLimitedException(this),
      UsageFailureReason.ServiceRequestTimeout or UsageFailureReason.ServiceUnavailable or UsageFailureReason.ServerError
        => new UsageServiceUnavailableException(this),
      _
        => new UsageServiceResponseException(this),
    };
    throw failure;
  }

  /// <summary>
  /// Reason is always None here, so IsRetryable is false and ErrorType, ErrorMessage, RetryAfter
  /// and Exception stay null. The record id comes from the backend.
  /// </summary>
  internal static UsageResult Stored(HttpStatusCode statusCode, string recordId, string responseBody) => new()
  {
    Success = true,
    Reason = UsageFailureReason.None,
    StatusCode = statusCode,
    RecordId = recordId,
    ResponseBody = responseBody,
  };

  /// <summary>
  /// Success is always false here. ErrorType is always derived from the reason and never taken from
  /// the caller, so ErrorType and Reason cannot disagree.
  /// </summary>
  internal static UsageResult Failure(UsageFailureReason reason, string message, HttpStatusCode? statusCode = null, string? responseBody = null, TimeSpan? retryAfter = null, Exception? exception = null) => new()
  {
    Success = false,
    Reason = reason,
    StatusCode = statusCode,
    ErrorType = UsageResult.DescribeErrorType(reason),
    ErrorMessage = message,
    ResponseBody = responseBody,
    RetryAfter = retryAfter,
    Exception = exception,
  };

  /// <summary>
  /// Any reason not listed, including None, gives "Unknown error". PayloadTooLarge and
  /// PayloadRejectedTooLarge share one text, so ErrorType alone cannot tell them apart.
  /// </summary>
  private static string DescribeErrorType(UsageFailureReason reason)
    => reason switch
    {
      UsageFailureReason.InvalidReport => "Invalid request",
      UsageFailureReason.PayloadTooLarge or UsageFailureReason.PayloadRejectedTooLarge => "Payload too large",
      UsageFailureReason.PayloadTooDeep => "Payload too deep",
      UsageFailureReason.SerializationFailed => "Data not serializable",
      UsageFailureReason.ProductNotConfiguredOrInvalidKey => "Product not configured",
      UsageFailureReason.InvalidRequestFormat => "Invalid request format",
      UsageFailureReason.InvalidData => "Invalid data",
      UsageFailureReason.MethodNotAllowed => "Method not allowed",
      UsageFailureReason.UnsupportedMediaType => "Content-Type must be application/json",
      UsageFailureReason.RateLimited => "Rate limited",
      UsageFailureReason.ServiceRequestTimeout => "Request timeout",
      UsageFailureReason.ServiceUnavailable => "Service unavailable",
      UsageFailureReason.ServerError => "Server error",
      UsageFailureReason.NetworkUnreachable => "Transport error",
      UsageFailureReason.Timeout => "Timeout",
      UsageFailureReason.Canceled => "Canceled",
      UsageFailureReason.Offline => "Offline",
      _ => "Unknown error",
    };
}
