using AlroRex.Events;
using AlroRex.Exceptions;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Threading;
using System.Diagnostics;
using System.Net;
using System.Net.Http;
using System.Threading.Tasks;
using System.Web.Http;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Enum.IsDefined accepts only exact named values. For a [Flags] enum, a combination that has
    /// no name of its own is rejected. Example: for an enum with A=0 and B=1, the value 5 gives
    /// "Invalid value '5' for 'x'. Valid values are: A, B." with a 400.
    /// </summary>
    internal static class EnumParameterValidator
    {
        public static void EnsureDefined<TEnum>(TEnum value, string parameterName) where TEnum : struct, System.Enum
        {
            if (System.Enum.IsDefined(typeof(TEnum), value))
            {
                return;
            }

            string validValues = string.Join(", ", System.Enum.GetNames(typeof(TEnum)));
            throw new ConfigApiException(
                $"Invalid value '{Convert.ToInt64(value)}' for '{parameterName}'. Valid values are: {validValues}.",
                (int)HttpStatusCode.BadRequest);
        }
    }

    /// <summary>
    /// Every check throws ConfigApiException carrying 400. Inside ExecuteServiceMethod*, that
    /// becomes a 400 response with Message and ErrorDetails.
    /// </summary>
    internal static class ApiInputValidation
    {
        private const int MaxFolderNameLength = 255;
        private static readonly char[] InvalidFolderNameCharacters = { '<', '>', ':', '"', '/', '|', '?', '*', '\'', ';', '%' };

        /// <summary>
        /// Null, empty and whitespace-only values are all rejected.
        /// </summary>
        public static void RequireNonEmpty(string value, string name)
        {
            if (string.IsNullOrWhiteSpace(value))
            {
                throw new ConfigApiException($"The '{name}' value is required and cannot be empty or whitespace.", (int)HttpStatusCode.BadRequest);
            }
        }

        /// <summary>
        /// Only Guid.Empty is rejected. Any other value passes, whatever its version bits.
        /// </summary>
        public static void RequireGuid(Guid value, string name)
        {
            if (value == Guid.Empty)
            {
                throw new ConfigApiException($"The '{name}' value must be a valid, non-empty GUID.", (int)HttpStatusCode.BadRequest);
            }
        }

        public static void RequireBody(object body, string name)
        {
            if (body == null)
            {
                throw new ConfigApiException($"A valid '{name}' request body is required.", (int)HttpStatusCode.BadRequest);
            }
        }

        /// <summary>
        /// Zero passes.
        /// </summary>
        public static void RequireNonNegative(long value, string name)
        {
            if (value < 0)
            {
                throw new ConfigApiException($"The '{name}' value must be zero or greater.", (int)HttpStatusCode.BadRequest);
            }
        }

        /// <summary>
        /// Segments are split on backslash, and empty segments from leading, trailing or doubled
        /// backslashes are skipped. So "\A\\B\" passes as A and B, while "\\" fails. The value is
        /// only checked, not normalised. A '/' separator is rejected per segment because it is in
        /// the invalid character list.
        /// </summary>
        public static void RequireSafeConsoleFolderPath(string value, string name)
        {
            RequireNonEmpty(value, name);

            string[] folderNames = value.Split('\\');
            bool hasFolderName = false;
            foreach (string folderName in folderNames)
            {
                if (folderName.Length == 0)
                {
                    continue;
                }

                RequireSafeFolderNameSegment(folderName, name);
                hasFolderName = true;
            }

            if (!hasFolderName)
            {
                throw new ConfigApiException($"The '{name}' value must contain at least one folder name.", (int)HttpStatusCode.BadRequest);
            }
        }

        /// <summary>
        /// The limit of 255 applies to each segment, not to the whole path. The order of the checks
        /// decides which message the client gets.
        /// </summary>
        private static void RequireSafeFolderNameSegment(string segment, string name)
        {
            if (segment.Length > MaxFolderNameLength)
            {
                throw new ConfigApiException(
                    $"The '{name}' value contains a folder name longer than {MaxFolderNameLength} characters.",
                    (int)HttpStatusCode.BadRequest);
            }

            foreach (char c in segment)
            {
                if (char.IsControl(c))
                {
                    throw new ConfigApiException($"The '{name}' value cannot contain control characters.", (int)HttpStatusCode.BadRequest);
                }

                if (Array.IndexOf(InvalidFolderNameCharacters, c) >= 0)
                {
                    throw new ConfigApiException($"The '{name}' value cannot contain the character '{c}'.", (int)HttpStatusCode.BadRequest);
                }
            }

            if (segment.IndexOf("--", StringComparison.Ordinal) >= 0)
            {
                throw new ConfigApiException($"The '{name}' value cannot contain the sequence '--'.", (int)HttpStatusCode.BadRequest);
            }

            // Trim() catches segments that are only Unicode whitespace. Trim(' ', '.') also
            // catches "." and ".." and mixes such as " . ".
            if (segment.Trim().Length == 0 || segment.Trim(' ', '.').Length == 0)
            {
                throw new ConfigApiException($"The '{name}' value cannot contain a folder name made up only of spaces or dots.", (int)HttpStatusCode.BadRequest);
            }

            // Only whitespace counts here. "A." passes, while " A" and "A " are rejected.
            if (segment != segment.Trim())
            {
                throw new ConfigApiException($"The '{name}' value cannot contain a folder name with leading or trailing whitespace.", (int)HttpStatusCode.BadRequest);
            }

            return;
        }
    }

    /// <summary>
    /// Best-effort drain of an incoming request body so the client does not surface a
    /// declared Content-Length mismatch when the service short-circuits with an early response.
    /// </summary>
    internal static class RequestBodyDrain
    {
        /// <summary>
        /// This is the same size as Stream.CopyTo's default buffer, and it stays below the
        /// 85,000-byte large object heap threshold.
        /// </summary>
        private const int _bufferSize = 81920;

        /// <summary>
        /// A null request or null content returns at once. Bytes are read until Read returns 0 and
        /// then discarded. Every exception is swallowed and logged only at debug level, so a drain
        /// failure never changes the response already chosen.
        /// </summary>
        public static async Task DrainAsync(HttpRequestMessage request, Action<string> logDebug = null)
        {
            if (request?.Content == null)
            {
                return;
            }

            try
            {
                System.IO.Stream stream = await request.Content.ReadAsStreamAsync().ConfigureAwait(false);
                if (stream == null || !stream.CanRead)
                {
                    return;
                }

                byte[] buffer = new byte[_bufferSize];
                while (await stream.ReadAsync(buffer, 0, buffer.Length).ConfigureAwait(false) > 0)
                {
                }
            }
            catch (Exception ex)
            {
                logDebug?.Invoke("Best-effort drain of the request body failed: " + ex.Message);
            }
        }

        /// <summary>
        /// Blocks on ReadAsStreamAsync. GetAwaiter().GetResult() rethrows the original exception,
        /// not an AggregateException, and the same catch logs it.
        /// </summary>
        public static void Drain(HttpRequestMessage request, Action<string> logDebug = null)
        {
            if (request?.Content == null)
            {
                return;
            }

            try
            {
                System.IO.Stream stream = request.Content.ReadAsStreamAsync().GetAwaiter().GetResult();
                if (stream == null || !stream.CanRead)
                {
                    return;
                }

                byte[] buffer = new byte[_bufferSize];
                while (stream.Read(buffer, 0, buffer.Length) > 0)
                {
                }
            }
            catch (Exception ex)
            {
                logDebug?.Invoke("Best-effort drain of the request body failed: " + ex.Message);
            }
        }
    }

    /// <summary>
    /// Represents a base class for API controllers that provides common functionality for handling HTTP requests
    /// and responses.
    /// </summary>
    /// <remarks>Derive from this class to create custom API controllers that require access to cancellation
    /// tokens, logging, and an event aggregator for domain events. This class is intended to standardize error
    /// handling, logging, and response formatting across the application's API controllers.</remarks>
    public abstract class VelverenApiController : ApiController
    {
        protected readonly CancellationToken _cancellationToken;
        protected readonly VelverenLogger _logger;
        protected readonly IEventAggregator _eventAggregator;

        /// <summary>The controller's logger under the name some controllers use.</summary>
        protected VelverenLogger Logger => _logger;

        /// <summary>
        /// The logger may be null. Every use goes through ?., so a null logger only silences
        /// logging.
        /// </summary>
        protected VelverenApiController(IEventAggregator  eventAggregator, CancellationToken cancellationToken, VelverenLogger logger)
        {
            _eventAggregator = eventAggregator;
            _cancellationToken = cancellationToken;

            this._logger = logger;
        }

        /// <summary>
        /// Best-effort drain of the (small, fixed-shape) request body after an early
        /// response, so a client that sent a large payload against an unbound route
        /// (404) or unexpected verb (405) does not get a connection abort instead of
        /// the intended error response.
        /// </summary>
        protected Task DrainRequestBodyAsync(HttpRequestMessage request)
        {
            return RequestBodyDrain.DrainAsync(request, msg => _logger?.LogDebug(msg));
        }

        protected void DrainRequestBody(HttpRequestMessage request)
        {
            RequestBodyDrain.Drain(request, msg => _logger?.LogDebug(msg));
        }

        private IHttpActionResult HandleConfigMgrNotConfigured(ConfigMgrNotConfiguredException ex, string controllerName, string actionName, string errorMessage)
        {
            // 503 + structured body the GUI client can branch on - distinct from a genuine
            // Configuration Manager communication failure (which returns HTTP 500 below).
            _logger?.LogWarning($"[{controllerName}] {actionName} requires a configured Configuration Manager connection - returning HTTP 503: {ex.Message}");
            var response = new
            {
                Message = ex.Message,
                ErrorDetails = errorMessage
            };
            return Content(HttpStatusCode.ServiceUnavailable, response);
        }

        /// <summary>
        /// Only 400–599 maps through. For example, 404 gives NotFound and true, while 200, 302 or 0
        /// give false with 500 in the out value.
        /// </summary>
        private static bool TryGetHttpErrorStatus(int statusCode, out HttpStatusCode httpStatus)
        {
            if (statusCode >= 400 && statusCode <= 599)
            {
                httpStatus = (HttpStatusCode)statusCode;
                return true;
            }

            httpStatus = HttpStatusCode.InternalServerError;
            return false;
        }

        /// <summary>
        /// Executes a service method with standardized error handling, timing, and logging.
        /// </summary>
        /// <param name="serviceMethod">The service method to execute.</param>
        /// <param name="errorMessage">The error message to include in exception responses.</param>
        /// <returns>An <see cref="IHttpActionResult"/> containing the result of the service method.</returns>
        /// <remarks>
        /// This method provides consistent error handling across all service methods by:
        /// - Measuring and logging execution time
        /// - Handling different exception types with appropriate HTTP status codes
        /// - Providing consistent error response formats
        /// - Logging detailed error information for debugging
        /// </remarks>
        protected async Task<IHttpActionResult> ExecuteServiceMethodAsync(Func<Task<IHttpActionResult>> serviceMethod, string errorMessage)
        {
            // actionName is the name of the method behind the delegate. For a lambda this differs
            // from the action's name, so log lines also carry controllerName.
            string controllerName = this.GetType().Name;
            string actionName = serviceMethod.Method.Name;
            Stopwatch perfTimer = Stopwatch.StartNew();

            _logger?.LogDebug($"[{controllerName}] {actionName} started");

            try
            {
                // Log request details for debugging
                if (Request != null)
                {
                    _logger?.LogDebug($"[{controllerName}] Request URI: {Request.RequestUri}");
                    _logger?.LogDebug($"[{controllerName}] HTTP Method: {Request.Method}");
                }

                // The await must stay inside the try. Returning the task unawaited would let its
                // exceptions bypass every catch below and the drain.
                var result = await serviceMethod().ConfigureAwait(false);
                return result;
            }
            catch (HttpResponseException httpEx)
            {
                // Preserve existing HttpResponseExceptions
                _logger?.LogDebug($"[{controllerName}] {actionName} threw HttpResponseException - StatusCode: {httpEx.Response?.StatusCode}");
                // throw; keeps the original stack. The finally block still drains the body before
                // the exception propagates.
                throw; // Re-throw to preserve original response
            }
            catch (ConfigApiException ex)
            {
                // Surface the carried status code and message as the response rather than
                // masking it as a 500.
                object responseObject = new
                {
                    Message = ex.Message,
                    ErrorDetails = errorMessage
                };

                // A ConfigApiException carrying 409 returns 409. One carrying 0 or 200 falls
                // through to the 500 below, still with the exception's message.
                if (TryGetHttpErrorStatus(ex.StatusCode, out HttpStatusCode httpStatus))
                {
                    _logger?.LogWarning($"[{controllerName}] {actionName} threw ConfigApiException - returning HTTP {(int)httpStatus}: {ex.Message}");
                    return Content(httpStatus, responseObject);
                }

                // Status codes outside the error range surface as a 500.
                _logger?.LogException(errorMessage, ex);
                return Content(HttpStatusCode.InternalServerError, responseObject);
            }
            catch (ConfigMgrNotConfiguredException ex)
            {
                return HandleConfigMgrNotConfigured(ex, controllerName, actionName, errorMessage);
            }
            catch (OperationCanceledException ex)
            {
                // This catches any OperationCanceledException, including TaskCanceledException not
                // tied to _cancellationToken, and answers with 408.
                _logger?.LogWarning($"[{controllerName}] {actionName} was cancelled");
                _logger?.LogException(errorMessage, ex);

                var cancelResponse = new
                {
                    Message = "Operation was cancelled",
                    ErrorDetails = errorMessage
                };
                return Content(HttpStatusCode.RequestTimeout, cancelResponse);
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"[{controllerName}] {actionName} failed");
                _logger?.LogException(errorMessage, ex);

                var errorResponse = new
                {
                    Message = ex.Message,
                    ErrorDetails = errorMessage
                };
                // The client receives ex.Message as the response Message.
                return Content(HttpStatusCode.InternalServerError, errorResponse);
            }
            finally
            {
                // Every response above may have short-circuited before the action
                // read its body - drain whatever the client sent so the connection can
                // close for keep-alive without a client-side content-length mismatch.
                await DrainRequestBodyAsync(Request).ConfigureAwait(false);
                // This runs after the drain on every path, including success and rethrow, so
                // Elapsed includes draining time.
                _logger?.LogDebug($"[{controllerName}] {actionName} finished with Elapsed Time: {perfTimer.Elapsed}");
            }
        }

        /// <summary>
        /// Executes a service method with standardized error handling, timing, and logging.
        /// </summary>
        /// <param name="serviceMethod">The service method to execute.</param>
        /// <param name="errorMessage">The error message to include in exception responses.</param>
        /// <returns>An <see cref="IHttpActionResult"/> containing the result of the service method.</returns>
        /// <remarks>
        /// This method provides consistent error handling across all service methods by:
        /// - Measuring and logging execution time
        /// - Handling different exception types with appropriate HTTP status codes
        /// - Providing consistent error response formats
        /// - Logging detailed error information for debugging
        /// </remarks>
        protected IHttpActionResult ExecuteServiceMethod(Func<IHttpActionResult> serviceMethod, string errorMessage)
        {
            // This mirrors ExecuteServiceMethodAsync branch for branch. Keep the two in step.
            string controllerName = this.GetType().Name;
            string actionName = serviceMethod.Method.Name;
            Stopwatch perfTimer = Stopwatch.StartNew();

            _logger?.LogDebug($"[{controllerName}] {actionName} started");

            try
            {
                // Log request details for debugging
                if (Request != null)
                {
                    _logger?.LogDebug($"[{controllerName}] Request URI: {Request.RequestUri}");
                    _logger?.LogDebug($"[{controllerName}] HTTP Method: {Request.Method}");
                }

                var result = serviceMethod();
                return result;
            }
            catch (HttpResponseException httpEx)
            {
                // Preserve existing HttpResponseExceptions
                _logger?.LogDebug($"[{controllerName}] {actionName} threw HttpResponseException - StatusCode: {httpEx.Response?.StatusCode}");
                throw; // Re-throw to preserve original response
            }
            catch (ConfigApiException ex)
            {
                // Surface the typed status code rather than defaulting to a 500.
                object responseObject = new
                {
                    Message = ex.Message,
                    ErrorDetails = errorMessage
                };

                // Same mapping as the async version: a code in 400–599 returns that code, and
                // anything else returns 500.
                if (TryGetHttpErrorStatus(ex.StatusCode, out HttpStatusCode httpStatus))
                {
                    _logger?.LogWarning($"[{controllerName}] {actionName} threw ConfigApiException - returning HTTP {(int)httpStatus}: {ex.Message}");
                    return Content(httpStatus, responseObject);
                }

                _logger?.LogException(errorMessage, ex);
                return Content(HttpStatusCode.InternalServerError, responseObject);
            }
            catch (ConfigMgrNotConfiguredException ex)
            {
                return HandleConfigMgrNotConfigured(ex, controllerName, actionName, errorMessage);
            }
            catch (OperationCanceledException ex)
            {
                _logger?.LogWarning($"[{controllerName}] {actionName} was cancelled");
                _logger?.LogException(errorMessage, ex);

                var cancelResponse = new
                {
                    Message = "Operation was cancelled",
                    ErrorDetails = errorMessage
                };
                return Content(HttpStatusCode.RequestTimeout, cancelResponse);
            }
            catch (Exception ex)
            {
                _logger?.LogDebug($"[{controllerName}] {actionName} failed");
                _logger?.LogException(errorMessage, ex);

                var errorResponse = new
                {
                    Message = ex.Message,
                    ErrorDetails = errorMessage
                };
                return Content(HttpStatusCode.InternalServerError, errorResponse);
            }
            finally
            {
                // Every response above may have short-circuited before the action
                // read its body - drain whatever the client sent so the connection can
                // close for keep-alive without a client-side content-length mismatch.
                DrainRequestBody(Request);
                _logger?.LogDebug($"[{controllerName}] {actionName} finished with Elapsed Time: {perfTimer.Elapsed}");
            }
        }
    }


}
