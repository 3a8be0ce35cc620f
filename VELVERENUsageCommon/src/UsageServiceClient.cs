/*
 * Wraps the canonical usage client behind an older constructor and method shape. The constructors
 * resolve the ingest address and build validated options once. Each send can run local envelope
 * checks, then passes the data to the inner client and copies its result into this namespace's
 * result type. A failed local check is logged and returned as a failed result with status 400, and
 * no network call is made. The boolean send overloads return only the success flag of the detailed
 * ones.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using VELVEREN.Usage.Common.Exceptions;
using Microsoft.Extensions.Logging;
using VELVEREN.Usage.Common.Models;

namespace VELVEREN.Usage.Common
{
    /// <summary>
    /// Deprecated compatibility facade over the canonical usage client.
    /// It retains the original constructor/method shapes while delegating send behavior to
    /// velveren.usage.common.UsageClient. New callers should register and inject
    /// velveren.usage.common.IUsageClient instead.
    /// </summary>
    [Obsolete("Use velveren.usage.common.IUsageClient (register with services.AddVelverenUsage(...)). Retained for backward compatibility; it will not gain new features.")]
    public class UsageServiceClient : IUsageServiceClient
    {
        public const string DefaultBaseUrl = "https://us-dev.velveren.example/api/usage";

        /// <summary>
        /// Semantic-version pattern with an optional leading v. It is checked against the version
        /// only when client-side validation is on, and it is compiled once and shared across
        /// instances.
        /// </summary>
        private static readonly Regex SemVerRegex = new Regex(
            @"^v?(0|[1-9]\d*)\.(0|[1-9]\d*)\.(0|[1-9]\d*)(?:-((?:0|[1-9]\d*|\d*[a-zA-Z-][0-9a-zA-Z-]*)(?:\.(?:0|[1-9]\d*|\d*[a-zA-Z-][0-9a-zA-Z-]*))*))?(?:\+([0-9a-zA-Z-]+(?:\.[0-9a-zA-Z-]+)*))?$",
            RegexOptions.Compiled);
        /// <summary>
        /// A caller ID may use letters, digits, hyphens and curly braces; its length is checked
        /// separately in TryValidateEnvelope.
        /// </summary>
        private static readonly Regex CallerIdRegex = new Regex(@"^[a-zA-Z0-9\-{}]+$", RegexOptions.Compiled);

        /// <summary>
        /// The pid, caller ID and version are kept here only for the local envelope checks; the
        /// inner client receives them through its options.
        /// </summary>
        private readonly int _pid;
        private readonly string _callerID;
        private readonly string _version;
        private readonly Microsoft.Extensions.Logging.ILogger _logger;
        private readonly velveren.usage.common.UsageClient _client;

        /// <summary>
        /// Optional client-side pre-screen of the envelope. Off by default.
        /// </summary>
        public bool ValidatePayloadClientSide { get; set; }

        /// <summary>
        /// Uses the default base URL and logs a warning. The body runs after the chained
        /// constructor has assigned the logger, so the logger is already non-null here.
        /// </summary>
        public UsageServiceClient(int pid, string callerID, string version, Dictionary<string, string> headers, IHttpClientFactory httpClientFactory, Microsoft.Extensions.Logging.ILogger logger)
            : this(pid, callerID, version, headers, DefaultBaseUrl, null, httpClientFactory, logger)
        {
            _logger.LogWarning("UsageServiceClient constructed with the default development base URL '{BaseUrl}'; set an explicit baseUrl for production.", DefaultBaseUrl);
        }

        public UsageServiceClient(int pid, string callerID, string version, Dictionary<string, string> headers, string baseUrl, IHttpClientFactory httpClientFactory, Microsoft.Extensions.Logging.ILogger logger)
            : this(pid, callerID, version, headers, baseUrl, null, httpClientFactory, logger)
        {
        }

        public UsageServiceClient(int pid, string callerID, string version, Dictionary<string, string> headers, string baseUrl, string telemetryKey, IHttpClientFactory httpClientFactory, Microsoft.Extensions.Logging.ILogger logger)
        {
            _pid = pid;
            _callerID = callerID;
            _version = version;
            // A null logger throws here, before any options are built; pid, caller ID and version
            // are stored without checks.
            _logger = logger ?? throw new ArgumentNullException(nameof(logger));

            // The telemetry key is null on the two shorter constructors. The address comes from
            // ResolveIngestUri, so a blank or malformed baseUrl falls back to the default.
            var options = velveren.usage.common.ValidatedUsageOptions.ForLegacyClient(pid, telemetryKey, callerID, version, ResolveIngestUri(baseUrl), headers);
            _client = new velveren.usage.common.UsageClient(options, httpClientFactory, null, logger);
        }

        public async Task<bool> SendUsageAsync<T>(T data)
        {
            var result = await SendUsageDetailedAsync(data).ConfigureAwait(false);
            return result.Success;
        }

        public async Task<bool> SendUsageAsync<T>(T data, HttpClient client)
        {
            var result = await SendUsageDetailedAsync(data, client).ConfigureAwait(false);
            return result.Success;
        }

        public async Task<UsageResult> SendUsageDetailedAsync<T>(T data)
        {
            // The pre-screen runs before any send, so a misconfigured client fails without a
            // network call; it checks the constructor values, not the data.
            if (ValidatePayloadClientSide && !TryValidateEnvelope(out var envelopeError))
            {
                _logger.LogError(envelopeError.Message);
                return Failure(envelopeError);
            }

            var result = await _client.SendAsync(data).ConfigureAwait(false);
            return Translate(result);
        }

        public async Task<UsageResult> SendUsageDetailedAsync<T>(T data, HttpClient client)
        {
            if (ValidatePayloadClientSide && !TryValidateEnvelope(out var envelopeError))
            {
                _logger.LogError(envelopeError.Message);
                return Failure(envelopeError);
            }

            // A null client becomes a retryable transport failure instead of being passed on to
            // the inner client.
            if (client == null)
            {
                return new UsageResult
                {
                    Success = false,
                    ErrorType = "Transport error",
                    ErrorMessage = "No HttpClient was supplied to SendUsageDetailedAsync.",
                    IsRetryable = true
                };
            }

            var result = await _client.SendAsync(data, client).ConfigureAwait(false);
            return Translate(result);
        }

        /// <summary>
        /// Maps the historical BaseUrl contract onto the canonical client.
        /// A URL ending in /api/usage or /internal/telemetry is used as it is;
        /// otherwise /usage is appended.
        /// </summary>
        internal static Uri ResolveIngestUri(string baseUrl)
        {
            // Blank input uses the default; otherwise whitespace and trailing slashes are removed.
            // For example, a base ending in /api/ becomes .../api and then gets /usage appended,
            // while one ending in /api/usage/ is kept as .../api/usage.
            var trimmed = string.IsNullOrWhiteSpace(baseUrl) ? DefaultBaseUrl : baseUrl.Trim().TrimEnd('/');
            var usagePath = trimmed.EndsWith("/api/usage", StringComparison.OrdinalIgnoreCase) ||
                            trimmed.EndsWith("/internal/telemetry", StringComparison.OrdinalIgnoreCase)
                ? trimmed
                : trimmed + "/usage";

            // A result that does not parse as an absolute URI, such as one without a scheme, falls
            // back to the default address instead of throwing.
            return Uri.TryCreate(usagePath, UriKind.Absolute, out var uri) ? uri : new Uri(DefaultBaseUrl);
        }

        /// <summary>
        /// Copies the inner client's result field by field into this namespace's result type.
        /// </summary>
        private static UsageResult Translate(velveren.usage.common.UsageResult result)
        {
            return new UsageResult
            {
                Success = result.Success,
                StatusCode = result.StatusCode,
                RecordId = result.RecordId,
                ErrorType = result.ErrorType,
                ErrorMessage = result.ErrorMessage,
                IsRetryable = result.IsRetryable
            };
        }

        private static UsageResult Failure(UsageServiceException ex) => new UsageResult
        {
            Success = false,
            StatusCode = ex.StatusCode,
            ErrorType = ex.ErrorType,
            ErrorMessage = ex.Message,
            IsRetryable = ex.IsRetryable
        };

        /// <summary>
        /// The checks run in the order pid, version, caller ID and stop at the first failure, so
        /// only one error is reported. Each failure has status 400, which IsRetryable treats as not
        /// retryable.
        /// </summary>
        private bool TryValidateEnvelope(out UsageServiceException error)
        {
            if (_pid == 0)
            {
                error = new UsageServiceException("pid must be a non-zero configured product id", HttpStatusCode.BadRequest, "Invalid pid");
                return false;
            }

            if (_version == null || !SemVerRegex.IsMatch(_version))
            {
                error = new UsageServiceException(string.Format(CultureInfo.InvariantCulture, "Version '{0}' must be a valid semantic version", _version), HttpStatusCode.BadRequest, "Invalid version");
                return false;
            }

            // For example, a 51-character ID fails on length even if every character matches the
            // pattern, and an empty string fails before the pattern runs.
            if (_callerID == null || _callerID.Length == 0 || _callerID.Length > 50 || !CallerIdRegex.IsMatch(_callerID))
            {
                error = new UsageServiceException("cid must be 1-50 characters (alphanumeric, hyphens, and curly braces)", HttpStatusCode.BadRequest, "Invalid caller ID");
                return false;
            }

            error = null;
            return true;
        }
    }
}
