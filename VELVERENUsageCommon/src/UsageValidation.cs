using System;
using System.Reflection;
using System.Text.RegularExpressions;

namespace velveren.usage.common
{
    /// <summary>
    /// The rules the usage service applies to pid, caller id and version.
    /// </summary>
    public static class UsageValidation
    {
        private static readonly Regex SemVerRegex = new Regex(
            @"^v?(0|[1-9]\d*)\.(0|[1-9]\d*)\.(0|[1-9]\d*)(?:-((?:0|[1-9]\d*|\d*[a-zA-Z-][0-9a-zA-Z-]*)(?:\.(?:0|[1-9]\d*|\d*[a-zA-Z-][0-9a-zA-Z-]*))*))?(?:\+([0-9a-zA-Z-]+(?:\.[0-9a-zA-Z-]+)*))?$",
            RegexOptions.Compiled );

        private static readonly Regex CallerIdRegex = new Regex( @"^[a-zA-Z0-9\-{}]{1,50}$", RegexOptions.Compiled );

        public static bool IsValidProductId( int productId ) => productId > 0;

        /// <summary>1-50 ASCII letters, digits, hyphens or curly braces, so a GUID in either form passes.</summary>
        public static bool IsValidCallerId( string? callerId ) => callerId != null && CallerIdRegex.IsMatch( callerId );

        public static bool IsValidVersion( string? version ) => version != null && SemVerRegex.IsMatch( version );

        public static string NormalizeVersion( string? version ) => version?.Trim() ?? string.Empty;

        /// <summary>Major.Minor.Build of the entry assembly; empty when there is none.</summary>
        public static string ResolveAssemblyVersion()
        {
            var version = Assembly.GetEntryAssembly()?.GetName().Version;
            return version == null ? string.Empty : $"{version.Major}.{version.Minor}.{Math.Max( version.Build, 0 )}";
        }
    }
}
