using System;

namespace BeldaVia
{
    class  TokenTranslator
    {
        internal const string TOKEN_RETURN_CODE = "%ReturnCode%";
        /// <summary>
        /// Replaces every occurrence of the token. If that throws, for example on a null string,
        /// the error is logged and the input is returned unchanged.
        /// </summary>
        internal static string ReplaceToken(string tokenizedString, string token, string tokenValue)
        {
            try
            {
                return tokenizedString.Replace(token, tokenValue);
            }
            catch (Exception ex)
            {
                Logger.Write($"An error occurred while replacing a token: {ex.Message}. [Token={token}] " +
                             $"[tokenValue={tokenValue}] [tokenizedString={tokenizedString}]", Logger.Severity.Errors);
                return tokenizedString;
            }
        }
    }
}
