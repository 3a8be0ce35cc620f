using System;

namespace BeldaVia
{
    /// <summary>
    /// Class supporting token replacing that can be used within command lines.
    /// Used to allow for example the add the return code for the installation or uninstallation to a command line argument
    /// </summary>
    internal class TokenTranslator
    {
        #region Constants

        internal const string TOKEN_RETURN_CODE = "%ReturnCode%";

        #endregion

        #region Methods

        #region Internal

        /// <summary>
        /// Will replace a token in a given tokanizedString, if such string is found and will return a modified strings
        /// </summary>
        /// <param name="tokenizedString">The string to search for tokens in</param>
        /// <param name="token">The token to replace</param>
        /// <param name="tokenValue">What is should be replaced with</param>
        /// <returns>A string containing replace token or just the original if token was not found</returns>
        internal static string ReplaceToken(string tokenizedString, string token, string tokenValue)
        {
            // If tokenizedString is null, Replace throws. The exception is caught and null is
            // returned unchanged. A null or empty token makes Replace throw too, and the input is
            // then returned as it was.
            try
            {
                // The match is ordinal and case-sensitive, and every occurrence is replaced. For
                // example, "rc=%ReturnCode%" with 0 gives "rc=0".
                return tokenizedString.Replace(token, tokenValue);
            }
            catch (Exception ex)
            {
                Logger.Write("An error occurred while replacing a token: " + ex.Message + ". [Token=" + token + "] [tokenValue=" + tokenValue + "] [tokenizedString=" + tokenizedString + "]", Logger.Severity.Errors);
            }

            return tokenizedString;
        }

        #endregion

        #endregion
    }
}
