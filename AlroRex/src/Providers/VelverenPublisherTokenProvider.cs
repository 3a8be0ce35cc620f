using Newtonsoft.Json;
using Polly;
using Polly.Retry;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Crypto;
using AlroRex.Events;
using AlroRex.OpenAPIs.Exceptions;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using System;
using System.Net.Http;
using System.Net.Http.Headers;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Cloud.Api.Users;

namespace AlroRex.Providers;

/// <summary>
/// Caches a machine-level bearer token obtained by sending a signed request for the stored
/// connection. After MAX_CONSECUTIVE_404s "connection not found" bursts it clears the connection
/// settings once and returns empty until a configured cloud connection resets it.
/// </summary>
public class VelverenPublisherTokenProvider : VelverenTokenProvider
{
    private const string CRYPTOKEYNAME = "Velveren";

    // Response body returned with a 404 when the Publisher connection no longer exists.
    private const string CONNECTION_NOT_FOUND = "Publisher connection not found";

    // After this many consecutive 404s we'll clear the VELVEREN Cloud connection & Publisher settings entirely and stop further attempts (until a new connection is created and this count is reset).
    private const int MAX_CONSECUTIVE_404s = 3;

    // Number of retries for failures during token acquisition.
    private const int MAX_TRANSIENT_RETRIES = 3;

    private readonly string _publisherVersion;
    private readonly string _machineId;

    private readonly ICoreSettingsService _coreSettingsService;
    private readonly IVelverenAnonAuthUsersService _usersService;
    private readonly VelverenLogger _logger;
    private readonly AsyncRetryPolicy _tokenAcquisitionRetryPolicy;

    private int _consecutive404s;
    private bool _connectionCleared; // Set true once we've given up (404 loop or 404 exception) so we stop hitting the cloud.
    private readonly object _clearLock = new(); // Preventing multiple 404s from racing to call ClearCloudConnectionSettings multiple times. e.g. If the consecutive 404 limit is hit, we want exactly one call to ClearCloudConnectionSettings

    public VelverenPublisherTokenProvider(ICoreSettingsService coreSettingsService, IVelverenAnonAuthUsersService velverenUsersService, IEventAggregator eventAggregator, Func<string, VelverenLogger> loggerFactory)
    {
        _publisherVersion = Assembly.GetExecutingAssembly().GetName().Version.ToString();
        _machineId = AlroRex.Telemetry.Telemetry.GetMachineIdentifier();

        _coreSettingsService = coreSettingsService;
        _usersService = velverenUsersService;
        _logger = loggerFactory(GetType().Name);

        // Retries any exception up to MAX_TRANSIENT_RETRIES times, for four attempts in all. A
        // "connection not found" 404 seen on a retry is only logged here; the consecutive counter
        // is bumped once per burst, after the last attempt.
        _tokenAcquisitionRetryPolicy = Policy.Handle<Exception>().RetryAsync(
            MAX_TRANSIENT_RETRIES,
            (exception, retryCount) =>
            {
                // The response body is trimmed of quotes because it may arrive as a JSON string
                // literal; the match ignores case.
                if (exception is ApiException { StatusCode: 404 } apiException
                        && apiException.Response.Trim('"').Equals(CONNECTION_NOT_FOUND, StringComparison.InvariantCultureIgnoreCase))
                {
                    _logger.LogWarning($"404 CONNECTION_NOT_FOUND on retry {retryCount} — consecutive count is {_consecutive404s}/{MAX_CONSECUTIVE_404s}.");
                    return;
                }

                _logger.LogWarning($"Transient error acquiring Publisher Access Token (attempt {retryCount}/{MAX_TRANSIENT_RETRIES}), retrying: {exception.Message}");
            }
        );

        // Stop attempting token acquisition once the connection is gracefully disconnected.
        eventAggregator.Subscribe<CloudConnectionDisconnectingEvent>(_ =>
        {
            // Shares the lock with the limit check so that a disconnect and a clear cannot
            // interleave.
            lock (_clearLock)
            {
                _connectionCleared = true;
                _consecutive404s = 0;
            }
            _logger.LogInformation("CloudConnectionDisconnectingEvent received — token acquisition suppressed for graceful disconnect.");
        });

        // Reset state once a fresh cloud connection is established so a new connection can acquire tokens again.
        eventAggregator.Subscribe<CloudConfigUpdatedEvent>(e =>
        {
            // Only a configured connection lifts the suppression; an unconfigured update leaves
            // the provider stopped.
            if (e.CloudConfig.IsConfigured)
            {
                _logger.LogInformation("New configured cloud connection detected — resetting consecutive 404 counter and cached token.");
                _consecutive404s = 0;
                _connectionCleared = false;
                // Emptying the token makes the next call fetch a fresh one instead of reusing a
                // token from the old connection.
                _token = string.Empty;
            }
        });
    }

    public override async Task<string> GetTokenAsync(CancellationToken cancellationToken)
    {
         // Once we've given up on the connection (404 loop or 404 exception), stop attempting further token acquisitions until a new publisher connection is created.
        if (_connectionCleared)
        {
            // Returning empty gives callers a "Bearer " header with no token rather than an
            // exception.
            return string.Empty;
        }

        var settings = _coreSettingsService.GetCoreSettings();

        // Must have cloud connection info and Public Key configured to even attempt token acquisition. If not, bail out early.
        if (string.IsNullOrWhiteSpace(settings.PublicKey1) || string.IsNullOrWhiteSpace(settings.PublicKey2) || string.IsNullOrWhiteSpace(settings.CustomerId))
        {
            return string.Empty;
        }

        // If the current token is expired or within 5 minutes of expiry, try to acquire a new one.
        if (JwtTokenHelper.ExpiresSoon(_token, 5, _logger))
        {
            try
            {
                await _tokenAcquisitionRetryPolicy.ExecuteAsync(async () =>
                {
                    // A key that is created here means no connection was registered with that key,
                    // so signing with it would be meaningless.
                    using var cryptography = new CryptographyProvider(CoreSettings.KeyProvider, CRYPTOKEYNAME, _logger);
                    if (!cryptography.KeyCreated)
                    {
                        // CustomerId was only checked for whitespace, so a non-GUID value makes
                        // Guid.Parse throw, and the policy retries that too.
                        var dto = new CloudConnectionDto
                        {
                            PublisherVersion = _publisherVersion,
                            Id = _machineId,
                            LicenseId = settings.LicenseKey,
                            CustomerId = Guid.Parse(settings.CustomerId)
                        };

                        var getPublisherAccessTokenDto = CreateSignedDto(dto, cryptography.Rsa);

                        // Acquire the Publisher Access Token from the cloud using the signed DTO.
                        var getPublisherAccessTokenResponse = await _usersService.GetPublisherAccessTokenAsync(getPublisherAccessTokenDto, cancellationToken).ConfigureAwait(false);

                         // Verify the response against the locally stored public keys.
                        if (CryptoUtilities.Verify(_coreSettingsService, getPublisherAccessTokenResponse, _logger))
                        {
                            _token = Encoding.UTF8.GetString(getPublisherAccessTokenResponse.Payload);

                            _logger.LogDebug("Publisher access token acquired");
                        }
                    }
                    else
                    {
                        // A key had to be created just now, so no connection exists yet.
                        _logger.LogError("A connection to the RallaTix cloud has not been created yet. Please create a connection first and try again.");

                        // Delete the key
                        try
                        {
                            // The key that was just created is removed so the next call sees "not
                            // created" again rather than a key the cloud doesn't know.
                            CryptographyProvider.DeleteKey(CoreSettings.KeyProvider, CRYPTOKEYNAME, _logger);
                        }
                        catch
                        {
                            // Best effort.
                        }
                        _token = string.Empty;
                    }
                });
            }
            catch (ApiException apiException) when (apiException.StatusCode == 404 && apiException.Response.Trim('"').Equals(CONNECTION_NOT_FOUND, StringComparison.InvariantCultureIgnoreCase))
            {
                // This is reached only when the last retry also got the 404, so one call adds
                // exactly one count here.
                _consecutive404s++;
                if (_consecutive404s >= MAX_CONSECUTIVE_404s)
                {
                     // If not already cleared, set the flag so we stop hitting the cloud and clear the connection settings exactly once.
                    lock (_clearLock)
                    {
                        // Checked again inside the lock so that ClearCloudConnectionSettings runs
                        // exactly once even when calls race.
                        if (!_connectionCleared)
                        {
                            _connectionCleared = true;
                            _logger.LogError($"Received {MAX_CONSECUTIVE_404s} consecutive 404 Not Found response bursts while trying to acquire a Publisher Access Token. Further attempts will be stopped. Please recreate the Publisher connection to the RallaTix cloud.");
                            _coreSettingsService.ClearCloudConnectionSettings(true);
                        }
                    }
                    return string.Empty;
                }

                // Within tolerance: keep the token empty and try again on the next call.
                _logger.LogException("while acquiring a token, connection to the RallaTix cloud has been deleted or has not been created yet. Please create a connection and try again.", apiException);
                _token = string.Empty;
            }
            catch (Exception e)
            {
                _logger.LogException("while getting a Publisher Access Token", e);
                _token = string.Empty;
            }
        }

        return _token;
    }

    /// <summary>
    /// Signs the exact UTF-8 JSON bytes that are sent as Payload, so the receiver can verify them
    /// without re-serializing.
    /// </summary>
    private GetPublisherAccessTokenRequestModel CreateSignedDto(CloudConnectionDto dto, RSA rsa)
    {
        // Serialize the dto and sign it.
        var dtoJson = JsonConvert.SerializeObject(dto);

        var dtoJsonBytes = Encoding.UTF8.GetBytes(dtoJson);

        var signature = CryptoUtilities.Sign(dtoJsonBytes, rsa);

        var getPublisherAccessTokenDto = new GetPublisherAccessTokenRequestModel
        {
            ConnectionId = dto.Id,
            CustomerId = dto.CustomerId,
            Payload = dtoJsonBytes,
            Signature = signature,
            HashAlgorithm = CryptoUtilities.HashAlgorithm.ToString(),
            SignaturePaddingMode = (AlroRex.Cloud.Api.Users.RSASignaturePaddingMode)CryptoUtilities.SignaturePadding
        };

        return getPublisherAccessTokenDto;
    }
}
