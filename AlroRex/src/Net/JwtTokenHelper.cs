using Microsoft.IdentityModel.JsonWebTokens;
using velveren.Logger;
using velveren.Logger.Extensions;
using System;
using System.Linq;
using System.Security.Claims;

namespace AlroRex.Net
{
    /// <summary>
    /// Provides helper methods for reading claims from a JWT without requiring
    /// token validation parameters (issuer, audience, signing key).
    /// Use this when you only need to extract claim values from a token
    /// that has already been validated elsewhere.
    /// </summary>
    public static class JwtTokenHelper
    {
        /// <summary>
        /// Reads the 'roles' claims from a JWT token without validation.
        /// </summary>
        /// <param name="token">Raw JWT string</param>
        /// <returns>Claims of type 'roles', or empty if no token provided</returns>
        public static System.Collections.Generic.IEnumerable<Claim> GetRolesFromToken(string token, VelverenLogger logger = null)
        {
            // Any failure to read the token, including a null or malformed string, is logged and
            // yields an empty sequence, so callers never see an exception from this method.
            try
            {
                var handler = new JsonWebTokenHandler();
                var jwt = handler.ReadJsonWebToken(token);
                // The filter is lazy and runs when the caller enumerates, so the claim type is
                // matched exactly and case-sensitively at that point.
                return jwt.Claims.Where(c => c.Type == "roles");
            }
            catch (Exception ex)
            {
                logger?.LogException("while reading roles from token", ex);
                return Enumerable.Empty<Claim>();
            }
        }

        /// <summary>
        /// Reads a claim from the jwt token
        /// </summary>
        /// <param name="token"></param>
        /// <param name="claimType"></param>
        /// <returns>The value for the given claimType</returns>
        public static string GetClaimFromToken(string token, string claimType, VelverenLogger logger = null)
        {
            try
            {
                var handler = new JsonWebTokenHandler();
                var jwt = handler.ReadJsonWebToken(token);
                // When the claim is missing or is not a string, the catch below turns the failure
                // into an empty string rather than an exception.
                return jwt.GetPayloadValue<string>(claimType);
            }
            catch (Exception ex)
            {
                logger?.LogException("while attempting to get claim " + claimType + " from token", ex);
                return string.Empty;
            }
        }

        /// <summary>
        /// Determines if the jwt token expires soon
        /// </summary>
        /// <param name="token"></param>
        /// <param name="minutes"></param>
        /// <returns></returns>
        public static bool ExpiresSoon(string token, int minutes = 5, VelverenLogger logger = null)
        {
            if (string.IsNullOrWhiteSpace(token))
                return true;

            // A token with no readable expiry comes back as DateTime.MinValue, which always falls
            // before the threshold, so an unreadable token counts as expiring soon.
            var expirationTime = GetExpirationTimeFromAccessToken(token, logger);
            DateTime thresholdTime = DateTime.UtcNow.AddMinutes(minutes);

            // With the default of 5 minutes, a token that expires at 12:04 UTC, checked at 12:00
            // UTC, gives true.
            return expirationTime <= thresholdTime;
        }

        /// <summary>
        /// Extracts the expiration time from the "exp" claim of a JSON Web Token (JWT).
        /// </summary>
        /// <param name="accessToken">A valid JWT string.</param>
        /// <returns>The expiration time as a UTC DateTime.</returns>
        public static DateTime? GetExpirationTimeFromAccessToken(string accessToken, VelverenLogger logger = null)
        {
            // A null or blank token returns null to mean no token yet, while a token without a
            // usable expiry returns DateTime.MinValue, so callers can tell these two cases apart.
            if (!string.IsNullOrWhiteSpace(accessToken))
            {
                try
                {
                    var expClaim = GetClaimFromToken(accessToken, "exp", logger);

                    // GetClaimFromToken already returns an empty string on failure, so this branch
                    // covers a missing claim, a non-numeric claim and a token that cannot be read.
                    if (!string.IsNullOrWhiteSpace(expClaim) && long.TryParse(expClaim, out long exp))
                    {
                        // exp holds whole seconds since the Unix epoch, so 1700000000 maps to
                        // 2023-11-14 22:13:20 UTC. A value outside the DateTimeOffset range
                        // throws, and the catch below handles it.
                        var expirationTimeOffset = DateTimeOffset.FromUnixTimeSeconds(exp);
                        return expirationTimeOffset.UtcDateTime;
                    }
                    else
                    {
                        logger?.LogError("The token does not contain a valid expiration claim");
                        return DateTime.MinValue;
                    }
                }
                catch (Exception ex)
                {
                    logger?.LogException("while attempting to get 'exp' expiration claim from token", ex);
                    return DateTime.MinValue;
                }
            }
            else
            {
                logger?.LogDebug("A token has not been acquired yet");
                return null;
            }
        }

    }
}
