/*
 * Fetches a user access token for a Guid from the users service when JwtTokenHelper reports the
 * cached one expires within five minutes, keeps it in the inherited token field, and logs whether
 * a non-empty token is now held.
 */
using AlroRex.Factories;
using AlroRex.Net;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Threading;
using System.Threading.Tasks;

namespace AlroRex.Providers;

public class VelverenUserTokenProvider : VelverenTokenProvider<Guid>
{
    private readonly IVelverenAadAuthUsersService<Guid> _velverenUsersService;
    private readonly VelverenLogger _logger;

    public VelverenUserTokenProvider(ICoreSettingsService coreSettingsService, IVelverenAadAuthUsersService<Guid> velverenUsersService, ILoggerFactory loggerFactory = null)
    {
        _velverenUsersService = velverenUsersService;
        // The logger is optional; every log call uses ?. so a null factory only disables logging.
        _logger = loggerFactory?.CreateInstance(nameof(VelverenUserTokenProvider));
    }

    /// <summary>
    /// The cache is a single field, not keyed by param1, so a token fetched for one Guid is
    /// returned for another until it nears expiry.
    /// </summary>
    public override async Task<string> GetTokenAsync(CancellationToken cancellationToken, Guid param1)
    {
        // If the current token will expire within the next 5 minutes,
        // then acquire a new one
        if (JwtTokenHelper.ExpiresSoon(_token, 5, null))
        {
            // Exceptions from the service reach the caller, and the previous token stays cached
            // because the assignment is skipped.
            var token = await _velverenUsersService.GetUserAccessTokenAsync(param1, cancellationToken).ConfigureAwait(false);
            _token = token;
        }

        if (!string.IsNullOrWhiteSpace(_token))
        {
            _logger?.LogDebug("User Access token acquired");
        }
        else
        {
            _logger?.LogError("Failed to acquire user access token");
        }

        return _token;
    }
}
