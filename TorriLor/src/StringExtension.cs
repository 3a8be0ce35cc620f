using System;
using System.Text;
using System.Text.RegularExpressions;

namespace TorriLor;

public static class StringExtension
{
    /// <summary>
    /// Determine whether one string contains another using the supplied StringComparison
    /// </summary>
    /// <param name="source">String to examine</param>
    /// <param name="toCheck">Value to check source for containing </param>
    /// <param name="comp">type of string comparison to use</param>
    /// <returns>return [TRUE] if the source contains to check string. [FALSE] if it does not or the source is NULL</returns>
    public static bool Contains(this string source, string toCheck, StringComparison comp)
    {
        // A null source makes the lifted comparison null >= 0, which is false, so null source
        // returns false instead of throwing.
        return source?.IndexOf(toCheck, comp) >= 0;
    }

    /// <summary>
    /// Returns the longest dotted number in the title, or empty when none is found, the match
    /// exceeds 30 characters, or matching throws (for example on a null title).
    /// </summary>
    public static string ExtractReleaseNumber(this string applicationTitle)
    {
        var versionFound = string.Empty;

        try
        {
            var match = Regex.Matches(applicationTitle, @"\d+\.\d+(\.\d+)?(\.\d+)?");

            //Only process if we actually found something
            if (match.Count > 0)
            {
                //Determine most likely version
                foreach (Match mVersion in match)
                {
                    // Add version if never added before
                    if (string.IsNullOrEmpty(versionFound))
                    {
                        versionFound = mVersion.Value;
                    }
                    else if (mVersion.Value.Length > versionFound.Length)
                    {
                        // Only a strictly longer match replaces the current one, so on equal
                        // lengths the earliest match in the title wins.
                        versionFound = mVersion.Value;
                    }
                }
            }
            
            // A match longer than 30 characters is treated as not being a version and gives an
            // empty result.
            if(versionFound.Length > 30)
                return string.Empty;
        }
        catch (Exception)
        {
            return string.Empty;
        }

        return versionFound;
    }

    /// <summary>
    ///  Determines if a string is evaluated as an HTTPS URL.
    /// </summary>
    public static bool IsHttpsUrl(this string value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return false;
        }

        // The result of TryCreate is ignored; a failed parse leaves uriResult null, which the next
        // line handles.
        Uri.TryCreate(value, UriKind.Absolute, out var uriResult);
        return uriResult != null && uriResult.Scheme == Uri.UriSchemeHttps;
    }
    
    /// <summary>
    ///  Determines if a string is evaluated as a URL.
    /// </summary>
    public static bool IsUrl(this string value)
    {
        if (string.IsNullOrWhiteSpace(value))
        {
            return false;
        }

        // Only absolute http and https addresses count; relative paths and other schemes such as
        // ftp or file return false.
        Uri.TryCreate(value, UriKind.Absolute, out var uriResult);
        return uriResult != null && (uriResult.Scheme == Uri.UriSchemeHttps || uriResult.Scheme == Uri.UriSchemeHttp);
    }

    /// <summary>
    /// Converts a string like "qemu-guest-agent" or "PowerCLI" into a display-friendly name like "Qemu Guest Agent" or "Power CLI".
    /// </summary>
    /// <param name="value"></param>
    /// <param name="splitChars">Characters to split words</param>
    /// <param name="removePrefixes">Common prefixes to remove</param>
    /// <param name="removeSuffixes">Common suffixes to remove</param>
    /// <param name="stringComparison">Culture/case sensitive</param>
    /// <returns>Cleaned and readable string</returns>
    public static string ToHumanReadable(
        this string value,
        char[] splitChars = null,
        string[] removePrefixes = null,
        string[] removeSuffixes = null,
        StringComparison stringComparison = StringComparison.InvariantCultureIgnoreCase)
    {
        // Null, empty and whitespace input is returned unchanged, not converted to empty.
        if (string.IsNullOrWhiteSpace(value))
        {
            return value;
        }

        var builtString = value;

        // Remove prefixes like "Microsoft " if requested
        if (removePrefixes != null)
        {
            // Prefixes are applied in array order against the already trimmed string, so more than
            // one prefix can be removed in sequence.
            foreach (var prefix in removePrefixes)
            {
                if (builtString.StartsWith(prefix, stringComparison))
                {
                    builtString = builtString.Substring(prefix.Length);
                }
            }
        }

        // Remove suffixes like ".exe" if requested
        if (removeSuffixes != null)
        {
            // Suffixes are likewise applied cumulatively in array order.
            foreach (var suffix in removeSuffixes)
            {
                if (builtString.EndsWith(suffix, stringComparison))
                {
                    builtString = builtString.Substring(0, builtString.Length - suffix.Length);
                }
            }
        }

        // If after cleanup it's empty, return empty
        if (string.IsNullOrWhiteSpace(builtString))
        {
            return string.Empty;
        }

        // Split into parts on the supplied delimiters
        var parts = splitChars != null && splitChars.Length > 0
            ? builtString.Split(splitChars, StringSplitOptions.RemoveEmptyEntries)
            : new[] { builtString };

        // Check whether the string is not already all-uppercase (like "PowerCLI" or "qemu")
        var isMixedCase = !string.Equals(
            builtString,
            builtString.ToUpperInvariant(),
            StringComparison.InvariantCulture);

        // Process each part
        var result = new System.Collections.Generic.List<string>();

        // The case decision is made once for the whole string, so one lowercase letter anywhere
        // makes every part get split and capitalised.
        foreach (var part in parts)
        {
            if (string.IsNullOrWhiteSpace(part))
                continue;

            if (isMixedCase)
            {
                // Split words inside a mixed case string, e.g. "PowerCLI" → "Power CLI"
                var sb = new StringBuilder(part.Length + 4);
                // Parts are never empty here because RemoveEmptyEntries is used when splitting,
                // and an unsplit string is non-blank after the earlier check.
                sb.Append(part[0]);

                for (int i = 1; i < part.Length; i++)
                {
                    var prev = part[i - 1];
                    var current = part[i];

                    bool addSpace = false;

                    // Add space before uppercase that follows lowercase
                    if (char.IsUpper(current) && char.IsLower(prev))
                    {
                        addSpace = true;
                    }
                    // Add space before uppercase letter followed by lowercase (acronym start)
                    else if (char.IsUpper(current) && char.IsUpper(prev) && i + 1 < part.Length && char.IsLower(part[i + 1]))
                    {
                        addSpace = true;
                    }
                    // Add space before numbers following letters
                    else if (char.IsDigit(current) && char.IsLetter(prev))
                    {
                        addSpace = true;
                    }
                    // Add space before letters following numbers
                    else if (char.IsLetter(current) && char.IsDigit(prev))
                    {
                        addSpace = true;
                    }

                    if (addSpace)
                        sb.Append(' ');

                    sb.Append(current);
                }

                // Split into words and capitalize each properly
                var words = sb.ToString().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
                foreach (var word in words)
                {
                    result.Add(CapitaliseWord(word));
                }
            }
            else
            {
                // For all-uppercase text, keep the part as it is (no splitting inside)
                result.Add(part);
            }
        }

        // Join everything with spaces
        return string.Join(" ", result);
    }

    /// <summary>
    /// Capitalises the first character of a word if it's not already capitalised.
    /// Leaves fully-uppercase runs intact (like "CLI").
    /// </summary>
    private static string CapitaliseWord(string word)
    {
        if (string.IsNullOrEmpty(word))
            return word;

        // Single characters fall through so a lone lowercase letter still gets capitalised; an
        // all-uppercase run longer than one is kept.
        if (word.Length > 1 && string.Equals(word, word.ToUpperInvariant(), StringComparison.InvariantCulture))
        {
            // Already all upper (like "CLI") — keep as is
            return word;
        }

        // Otherwise, capitalize first letter and leave rest alone
        return char.ToUpper(word[0]) + word.Substring(1);
    }
}
