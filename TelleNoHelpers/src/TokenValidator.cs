using System;
using System.Collections.Generic;
using System.Linq;

namespace TelleNo.Helpers
{
    /// <summary>
    /// Validates whether the '%...%' tokens present in a string are all recognized.
    /// </summary>
    public class TokenValidator
    {
        private readonly HashSet<string> _allowedTokens;

        /// <summary>
        /// Create a validator that considers the supplied token strings valid.
        /// Token strings should include any delimiters (for example "%TMP%").
        /// </summary>
        public TokenValidator(IEnumerable<string> allowedTokens)
        {
            // A null list gives a validator that allows nothing, so every token found is reported
            // as invalid. The default comparer is ordinal and case-sensitive, so "%tmp%" does not
            // match "%TMP%".
            _allowedTokens = new HashSet<string>(allowedTokens ?? Enumerable.Empty<string>());
        }

        /// <summary>
        /// Validate tokens found inside the provided text.
        /// Tokens are expected to be wrapped between '%' characters.
        /// result.IsValid is true when every token found matches an allowed token and no issues were found.
        /// </summary>
        public TokenValidationResult Validate(string text)
        {
            var res = new TokenValidationResult();
            // Null or empty text has no tokens and is always valid.
            if (string.IsNullOrEmpty(text))
            {
                res.IsValid = true;
                return res;
            }

            var invalid = new List<string>();
            var issues = new List<string>();

            int i = 0;
            while (i < text.Length)
            {
                if (text[i] == '%')
                {
                    // Each token closes at the nearest following '%', so the markers pair up left
                    // to right: in "%A%B%C%" the tokens are "%A%" and "%C%", and B is plain text.
                    int end = text.IndexOf('%', i + 1);
                    if (end == -1)
                    {
                        issues.Add("Unmatched '%' found.");
                        // An unmatched '%' ends the scan, so only the tokens before it are
                        // checked.
                        break; // stop scanning after unmatched marker
                    }

                    // The token keeps both '%' markers, which is why allowed tokens must be given
                    // with their delimiters.
                    string token = text.Substring(i, end - i + 1);

                    // Token "%%" would be empty between markers -> invalid empty token
                    if (token.Length == 2)
                    {
                        issues.Add("Found empty token '%%'.");
                        // "%%" is put in both lists, so it shows as an invalid token and also as
                        // an issue.
                        invalid.Add(token);
                    }
                    else if (!_allowedTokens.Contains(token))
                    {
                        invalid.Add(token);
                    }

                    // Scanning resumes after the closing marker, so that '%' is never reused as
                    // the start of another token.
                    i = end + 1;
                }
                else
                {
                    i++;
                }
            }

            // Distinct preserves first-seen order
            res.InvalidTokens = invalid.Distinct(StringComparer.Ordinal).ToArray();
            res.Issues = issues.ToArray();
            // Duplicates are removed above, but Issues keeps every entry, so repeated "%%" tokens
            // produce repeated issue messages.
            res.IsValid = res.InvalidTokens.Length == 0 && res.Issues.Length == 0;

            return res;
        }

        /// <summary>
        /// Convenience static method to validate a single string with an allowed token set.
        /// </summary>
        public static TokenValidationResult Validate(string text, IEnumerable<string> allowedTokens)
        {
            var v = new TokenValidator(allowedTokens);
            return v.Validate(text);
        }
    }

    public sealed class TokenValidationResult
    {
        public bool IsValid { get; set; }
        public string[] InvalidTokens { get; set; } = new string[0];
        public string[] Issues { get; set; } = new string[0];

        public override string ToString()
        {
            if (IsValid) return "Valid";
            var parts = new List<string>();
            if (InvalidTokens != null && InvalidTokens.Length > 0)
                parts.Add("Invalid tokens: " + string.Join(", ", InvalidTokens));
            if (Issues != null && Issues.Length > 0)
                parts.Add(string.Join("; ", Issues));
            return string.Join(" | ", parts);
        }
    }
}
