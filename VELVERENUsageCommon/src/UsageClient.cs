using System;
using System.Collections.Generic;
using System.Globalization;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Text.Json;
using System.Threading;
using System.Threading.Tasks;
using Microsoft.Extensions.Logging;

namespace velveren.usage.common
{
    /// <summary>
    /// Posts each report as one JSON <see cref="UsageReport{T}"/> to <see cref="ValidatedUsageOptions.Endpoint"/> and
    /// maps the outcome to a <see cref="UsageResult"/>; it throws only for a null client. After
    /// OfflineFailureThreshold transport failures in a row it sends nothing for OfflineCooldown.
    /// </summary>
    public sealed class UsageClient : IUsageClient
    {
        /// <summary>The <c>error</c> texts of a 400 answer that name a more specific reason than InvalidReport.</summary>
        private static readonly Dictionary<string, UsageFailureReason> BadRequestReasons = new Dictionary<string, UsageFailureReason>( StringComparer.OrdinalIgnoreCase )
        {
            [UsageErrorTypes.PayloadTooLarge] = UsageFailureReason.PayloadTooLarge,
            [UsageErrorTypes.PayloadTooDeep] = UsageFailureReason.PayloadTooDeep,
            [UsageErrorTypes.InvalidRequestFormat] = UsageFailureReason.InvalidRequestFormat,
            [UsageErrorTypes.InvalidData] = UsageFailureReason.InvalidData,
        };

        private readonly IHttpClientFactory _httpClientFactory;
        private readonly Func<DateTimeOffset> _clock;
        private readonly ILogger? _logger;
        private readonly object _gate = new object();
        private int _transportFailures;
        private DateTimeOffset _offlineUntil = DateTimeOffset.MinValue;

        public UsageClient( UsageOptions options, IHttpClientFactory httpClientFactory, ILogger<UsageClient>? logger )
            : this( ( options ?? throw new ArgumentNullException( nameof( options ) ) ).Validate(), httpClientFactory, null, logger )
        {
        }

        /// <param name="clock">Current UTC time for the offline cooldown; null uses the system clock.</param>
        internal UsageClient( ValidatedUsageOptions options, IHttpClientFactory httpClientFactory, Func<DateTimeOffset>? clock, ILogger? logger )
        {
            Options = options ?? throw new ArgumentNullException( nameof( options ) );
            _httpClientFactory = httpClientFactory;
            _clock = clock ?? ( () => DateTimeOffset.UtcNow );
            _logger = logger;
        }

        public ValidatedUsageOptions Options { get; }

        public Task<UsageResult> SendAsync<T>( T data, CancellationToken cancellationToken = default )
        {
            return SendAsync( data, _httpClientFactory.CreateClient( Options.HttpClientName ), cancellationToken );
        }

        public async Task<UsageResult> SendAsync<T>( T data, HttpClient httpClient, CancellationToken cancellationToken = default )
        {
            if ( httpClient == null )
            {
                throw new ArgumentNullException( nameof( httpClient ) );
            }

            lock ( _gate )
            {
                if ( _clock() < _offlineUntil )
                {
                    return Log( UsageResult.Failure( UsageFailureReason.Offline, $"Not sent: the usage service was unreachable {Options.OfflineFailureThreshold} times in a row; sending resumes at {_offlineUntil:u}." ) );
                }
            }

            var rejected = Serialize( data, out var body );
            if ( rejected != null )
            {
                return Log( rejected );
            }

            using var timeout = CancellationTokenSource.CreateLinkedTokenSource( cancellationToken );
            timeout.CancelAfter( Options.Timeout );
            try
            {
                using var request = new HttpRequestMessage( HttpMethod.Post, Options.Endpoint ) { Content = new ByteArrayContent( body ) };
                request.Content.Headers.ContentType = new MediaTypeHeaderValue( "application/json" );
                request.Headers.TryAddWithoutValidation( "pid", Options.ProductIdHeaderValue );
                request.Headers.TryAddWithoutValidation( "X-VELVEREN-Telemetry-Key", Options.TelemetryKey );
                if ( Options.EdgeApiKey != null )
                {
                    request.Headers.TryAddWithoutValidation( "X-Api-Key", Options.EdgeApiKey );
                }
                if ( Options.UserAgent != null )
                {
                    request.Headers.TryAddWithoutValidation( "User-Agent", Options.UserAgent );
                }
                foreach ( var header in Options.AdditionalHeaders )
                {
                    request.Headers.TryAddWithoutValidation( header.Key, header.Value );
                }

                using var response = await httpClient.SendAsync( request, timeout.Token ).ConfigureAwait( false );
                var responseBody = response.Content == null ? null : await response.Content.ReadAsStringAsync().ConfigureAwait( false );
                return Record( Interpret( response, responseBody ) );
            }
            catch ( OperationCanceledException ex ) when ( cancellationToken.IsCancellationRequested )
            {
                return Record( UsageResult.Failure( UsageFailureReason.Canceled, "The caller canceled the send.", exception: ex ) );
            }
            catch ( OperationCanceledException ex )
            {
                return Record( UsageResult.Failure( UsageFailureReason.Timeout, $"No answer within {Options.Timeout}.", exception: ex ) );
            }
            catch ( HttpRequestException ex )
            {
                return Record( UsageResult.Failure( UsageFailureReason.NetworkUnreachable, ex.GetBaseException().Message, exception: ex ) );
            }
        }

        public async Task<bool> TrySendAsync<T>( T data, CancellationToken cancellationToken = default )
        {
            try
            {
                return ( await SendAsync( data, cancellationToken ).ConfigureAwait( false ) ).Success;
            }
            catch ( Exception ex )
            {
                _logger?.LogWarning( ex, "Usage report could not be sent." );
                return false;
            }
        }

        /// <summary>Builds the request body; returns the failure when the report can't be sent as it is.</summary>
        private UsageResult? Serialize<T>( T data, out byte[] body )
        {
            body = null;
            var report = new UsageReport<T>
            {
                ProductId = Options.ProductId,
                Version = Options.Version,
                Timestamp = DateTime.UtcNow.ToString( "yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture ),
                CallerId = Options.CallerId,
                Data = data,
            };
            try
            {
                body = JsonSerializer.SerializeToUtf8Bytes( report );
            }
            catch ( Exception ex ) when ( ex is JsonException || ex is NotSupportedException || ex is InvalidOperationException )
            {
                return UsageResult.Failure( UsageFailureReason.SerializationFailed, ex.Message, exception: ex );
            }

            if ( body.Length > Options.MaxRequestBytes )
            {
                return UsageResult.Failure( UsageFailureReason.PayloadTooLarge, $"The report is {body.Length} bytes; at most {Options.MaxRequestBytes} are allowed." );
            }

            // The envelope is depth 0, so the deepest object or array start inside it is the depth of the data.
            var depth = 0;
            var reader = new Utf8JsonReader( body );
            while ( reader.Read() )
            {
                if ( reader.TokenType == JsonTokenType.StartObject || reader.TokenType == JsonTokenType.StartArray )
                {
                    depth = Math.Max( depth, reader.CurrentDepth );
                }
            }
            if ( depth > Options.MaxPayloadDepth )
            {
                return UsageResult.Failure( UsageFailureReason.PayloadTooDeep, $"The data is nested {depth} deep; at most {Options.MaxPayloadDepth} is allowed." );
            }

            return null;
        }

        private UsageResult Interpret( HttpResponseMessage response, string? body )
        {
            var status = response.StatusCode;
            if ( response.IsSuccessStatusCode )
            {
                if ( !Options.CaptureRecordId )
                {
                    return UsageResult.Stored( status, null, body );
                }
                if ( !TryReadObject( body, out var root ) )
                {
                    return UsageResult.Failure( UsageFailureReason.MisconfiguredServer, $"The endpoint answered {(int)status} without a JSON body; check that it is the usage service.", status, body );
                }
                var recordId = ReadString( root, "recordId" );
                return recordId == null
                    ? UsageResult.Failure( UsageFailureReason.UnexpectedResponse, "The success answer carries no recordId.", status, body )
                    : UsageResult.Stored( status, recordId, body );
            }

            var reason = (int)status switch
            {
                400 => TryReadObject( body, out var error ) && ReadString( error, "error" ) is string text && BadRequestReasons.TryGetValue( text, out var specific )
                    ? specific
                    : UsageFailureReason.InvalidReport,
                403 => UsageFailureReason.ProductNotConfiguredOrInvalidKey,
                405 => UsageFailureReason.MethodNotAllowed,
                408 => UsageFailureReason.ServiceRequestTimeout,
                413 => UsageFailureReason.PayloadRejectedTooLarge,
                415 => UsageFailureReason.UnsupportedMediaType,
                429 => UsageFailureReason.RateLimited,
                503 => UsageFailureReason.ServiceUnavailable,
                >= 500 => UsageFailureReason.ServerError,
                _ => UsageFailureReason.UnexpectedStatusCode,
            };
            var retryAfter = response.Headers.RetryAfter?.Delta
                ?? ( response.Headers.RetryAfter?.Date is DateTimeOffset at ? at - _clock() : (TimeSpan?)null );
            return UsageResult.Failure( reason, $"The usage service answered {(int)status} ({status}).", status, body, retryAfter );
        }

        /// <summary>Counts transport failures in a row and starts the offline cooldown at the threshold; any answer resets the count.</summary>
        private UsageResult Record( UsageResult result )
        {
            lock ( _gate )
            {
                if ( result.Reason == UsageFailureReason.NetworkUnreachable || result.Reason == UsageFailureReason.Timeout )
                {
                    if ( ++_transportFailures >= Options.OfflineFailureThreshold && Options.OfflineCooldown > TimeSpan.Zero )
                    {
                        _offlineUntil = _clock() + Options.OfflineCooldown;
                        _transportFailures = 0;
                    }
                }
                else if ( result.Reason != UsageFailureReason.Canceled )
                {
                    _transportFailures = 0;
                }
            }
            return Log( result );
        }

        private UsageResult Log( UsageResult result )
        {
            if ( !result.Success )
            {
                _logger?.LogDebug( "Usage report not stored: {Reason} {Message}", result.Reason, result.ErrorMessage );
            }
            return result;
        }

        private static bool TryReadObject( string? body, out JsonElement root )
        {
            root = default;
            try
            {
                using var document = JsonDocument.Parse( body ?? string.Empty );
                root = document.RootElement.Clone();
                return root.ValueKind == JsonValueKind.Object;
            }
            catch ( JsonException )
            {
                return false;
            }
        }

        private static string? ReadString( JsonElement element, string name )
        {
            foreach ( var property in element.EnumerateObject() )
            {
                if ( string.Equals( property.Name, name, StringComparison.OrdinalIgnoreCase ) && property.Value.ValueKind == JsonValueKind.String )
                {
                    return property.Value.GetString();
                }
            }
            return null;
        }
    }
}
