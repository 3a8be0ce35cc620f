using System;
using System.Text;
using System.Text.RegularExpressions;

namespace TelleNo.Helpers
{
    /// <summary>
    /// Utilities for matching wildcard patterns against source strings.
    /// Supported wildcard characters:
    /// - * or % : zero or more characters
    /// - ? or _ : exactly one character
    ///
    /// This helper will also treat an input pattern as a "contains" wildcard when
    /// no explicit wildcard characters are detected (e.g. pattern "MYFILE" -> "*MYFILE*").
    /// </summary>
    public static class WildcardMatcher
    {
        /// <summary>
        /// Returns true if the source text matches the given wildcard pattern.
        /// </summary>
        /// <param name="text">Source string to test.</param>
        /// <param name="pattern">Wildcard pattern (supports '*', '%', '?' and '_'). If null/empty returns true.</param>
        /// <param name="ignoreCase">Perform case-insensitive matching if true (default).</param>
        /// <param name="treatAsContains">If true and pattern contains no explicit wildcard chars, the pattern will be converted to "*pattern*" (contains semantics).</param>
        public static bool IsMatch(string text, string pattern, bool ignoreCase = true, bool treatAsContains = true)
        {
            // An empty pattern matches everything, even null or empty text; only a non-empty
            // pattern rejects empty text.
            if (string.IsNullOrEmpty(pattern))
            {
                // No pattern - always a match
                return true;
            }

            if (string.IsNullOrEmpty(text))
                return false;

            try
            {
                // If pattern isn't wildcard-ish and the helper wants "contains" semantics,
                // wrap the pattern with wildcards so "MYFILE" matches text containing "MYFILE".
                if (treatAsContains && !HasExplicitWildcards(pattern))
                {
                    // A plain "abc" becomes "*abc*" and matches "xabcx", but "a_c" counts as a
                    // wildcard pattern, so it is anchored at both ends and '_' matches any single
                    // character.
                    pattern = "*" + pattern + "*";
                }

                // Convert wildcard pattern to regex pattern and do matching
                string regexPattern = ConvertWildcardToRegex(pattern);
                var options = (ignoreCase ? RegexOptions.IgnoreCase : RegexOptions.None) | RegexOptions.Singleline;
                // The regex is built from escaped characters plus ".*" and ".", so it always
                // parses.
                return Regex.IsMatch(text, regexPattern, options);
            }
            catch (Exception)
            {
                // On any failure fallback to a safe contains check for robustness
                string core = pattern?.Trim('*').Trim('%') ?? string.Empty;
                // The fallback uses the pattern after any "*...*" wrapping, and only outer '*' and
                // '%' are trimmed; any '?' or '_' is matched literally.
                return ignoreCase ? text.IndexOf(core, StringComparison.OrdinalIgnoreCase) >= 0 : text.Contains(core);
            }
        }

        /// <summary>
        /// Converts a wildcard pattern into an equivalent regex pattern.
        /// The returned regex pattern will anchor to start and end (^...$).
        /// Supported wildcards: '*' or '%' -> '.*', '?' or '_' -> '.'
        /// </summary>
        public static string ToRegex(string pattern, bool treatAsContains = true)
        {
            // An empty pattern gives a regex that matches any string, which keeps it in line with
            // IsMatch.
            if (string.IsNullOrEmpty(pattern))
                return "^.*$";

            if (treatAsContains && !HasExplicitWildcards(pattern))
            {
                pattern = "*" + pattern + "*";
            }

            return ConvertWildcardToRegex(pattern);
        }

        private static bool HasExplicitWildcards(string pattern)
        {
            if (string.IsNullOrEmpty(pattern)) return false;
            // If contains any of the supported wildcard characters consider it explicit
            return pattern.IndexOfAny(new[] { '*', '%', '?', '_' }) >= 0;
        }

        private static string ConvertWildcardToRegex(string wildcardPattern)
        {
            var sb = new StringBuilder();
            sb.Append('^');
            var p = wildcardPattern;
            for (int i = 0; i < p.Length; i++)
            {
                char c = p[i];
                switch (c)
                {
                    case '%':
                    case '*':
                        // '%' and '_' are wildcards, as in SQL LIKE, so a literal percent sign or
                        // underscore in a pattern cannot be matched exactly.
                        sb.Append(".*");
                        break;
                    case '?':
                    case '_':
                        sb.Append('.');
                        break;
                    default:
                        // Every other character is escaped one at a time, so regex metacharacters
                        // such as '.' or '(' match literally: "a.b*" becomes "^a\.b.*$".
                        sb.Append(Regex.Escape(c.ToString()));
                        break;
                }
            }
            // Anchoring at both ends makes the whole string match the pattern, not just part of
            // it; the contains wrapping supplies the "part of" behaviour when wanted.
            sb.Append('$');
            return sb.ToString();
        }
    }
}
