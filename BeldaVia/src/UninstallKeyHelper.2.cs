/*
 * Finds installed applications by scanning registry Uninstall keys, filtering them by name and
 * version patterns and a minimum version, and picks a removal command line.
 * GetFilteredUninstallKeys chooses the 32-bit and/or 64-bit view from the settings and calls
 * GetAppUninstallKeys. That method opens the per-user and/or machine Uninstall roots and passes
 * each product subkey through ProcessUninstallKey, ProcessSubUninstallKey, IsMatch and
 * ProcessMatchingUninstallKey, all of which append to one shared result list.
 * ResolveUninstallString chooses a string from that list, and MonitorUninstallKey polls the filter
 * until matching keys appear or disappear.
 */
using Microsoft.Win32;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;

namespace BeldaVia
{
    public static class UninstallKeyHelper
    {
        /// <summary>
        /// Resolves the uninstall string to use with the silent uninstall method.
        /// </summary>
        /// <param name="uninstallKeyList">A list of UninstallKey objects to use for resolving the uninstall string.</param>
        /// <returns>The uninstall string to use with the silent uninstall method.</returns>
        public static string ResolveUninstallString(List<UninstallKey> uninstallKeyList)
        {
            string uninstallString = string.Empty;

            // An empty list returns string.Empty, and a null list throws here.
            if(uninstallKeyList.Any())
            {
                // Entries with SystemComponent 1 are used only when no other entry exists. The
                // order of preference is the first non-system entry with a QuietUninstallString,
                // then the first non-system entry's UninstallString, then the same two steps over
                // the whole list.
                List<UninstallKey> primaryUninstallKeyList = uninstallKeyList.Where(arpUninstall => arpUninstall.SystemComponent != 1).ToList();

                if(primaryUninstallKeyList.Any())
                {
                    UninstallKey primaryUninstallKeyListWithQuietUninstallString = primaryUninstallKeyList.FirstOrDefault(arpUninstall => !string.IsNullOrEmpty(arpUninstall.QuietUninstallString));

                    if(primaryUninstallKeyListWithQuietUninstallString != null)
                    {
                        uninstallString = primaryUninstallKeyListWithQuietUninstallString.QuietUninstallString;
                        Logger.Write("QuietUninstallString found. This will be used instead of UninstallString.", Logger.Severity.Information);
                    }
                    else
                    {
                        // The chosen entry's UninstallString is returned as it is, even if it is
                        // null or empty.
                        uninstallString = primaryUninstallKeyList[0].UninstallString;
                    }
                }
                else
                {
                    UninstallKey uninstallKeyListWithQuietUninstallString = uninstallKeyList.FirstOrDefault(arpUninstall => !string.IsNullOrEmpty(arpUninstall.QuietUninstallString));

                    if(uninstallKeyListWithQuietUninstallString != null)
                    {
                        uninstallString = uninstallKeyListWithQuietUninstallString.QuietUninstallString;
                        Logger.Write("QuietUninstallString found. This will be used instead of UninstallString.", Logger.Severity.Information);
                    }
                    else
                    {
                        uninstallString = uninstallKeyList[0].UninstallString;
                    }
                }
            }

            return uninstallString;
        }
        internal static List<UninstallKey> GetFilteredUninstallKeys(AppSettings appSettings)
        {
            List<UninstallKey> filteredUninstallKeys = new List<UninstallKey>();

            // Any 32-bit results are added before the 64-bit ones, so ResolveUninstallString
            // prefers 32-bit entries when both views match.
            if(appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Both || appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Only32BitSearch)
            {
                List<UninstallKey> uninstallKeys32Bit = GetAppUninstallKeys(appSettings.ApplicationNameFilter, appSettings.ApplicationNameExclude, appSettings.ApplicationRegExNameFilter, appSettings.ApplicationVersionFilter, appSettings.ApplicationMajorVersionFilter, true, appSettings.InstallationBehavior);

                filteredUninstallKeys.AddRange(uninstallKeys32Bit);
            }

            // On a 32-bit OS the 64-bit pass is skipped, so Only64BitSearch there yields an empty
            // list.
            if(Environment.Is64BitOperatingSystem)
            {
                if(appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Only64BitSearch || appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Both)
                {
                    List<UninstallKey> uninstallKeys64Bit = GetAppUninstallKeys(appSettings.ApplicationNameFilter, appSettings.ApplicationNameExclude, appSettings.ApplicationRegExNameFilter, appSettings.ApplicationVersionFilter, appSettings.ApplicationMajorVersionFilter, false, appSettings.InstallationBehavior);
                    filteredUninstallKeys.AddRange(uninstallKeys64Bit);
                }
            }

            return filteredUninstallKeys;
        }

        /// <summary>
        /// Software reads the per-user root and MSI reads the machine root; SoftwareAndMSI returns
        /// both, per-user first. Only the machine root honours isWow6432Node, because HKCU is
        /// always opened in the 64-bit view. The returned subkeys outlive the disposed base keys,
        /// and ProcessUninstallKey closes each one.
        /// </summary>
        static List<RegistryKey> GetAllUninstallKeys(bool isWow6432Node, ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            List<RegistryKey> uninstallKeys = new List<RegistryKey>();
            if(installationBehavior == ScriptRunnerEnums.InstallationBehavior.Software || installationBehavior == ScriptRunnerEnums.InstallationBehavior.SoftwareAndMSI)
            {
                using(RegistryKey registryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64))
                {
                    // OpenSubKey returns null when the path is absent, and that null is still
                    // added. ProcessUninstallKey's outer catch then absorbs the failure, so the
                    // root contributes nothing.
                    RegistryKey user = registryKey.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", false);
                    uninstallKeys.Add(user);
                    registryKey.Close();
                }
            }
            if(installationBehavior == ScriptRunnerEnums.InstallationBehavior.MSI || installationBehavior == ScriptRunnerEnums.InstallationBehavior.SoftwareAndMSI)
            {
                RegistryView regView = isWow6432Node ? RegistryView.Registry32 : RegistryView.Registry64;
                using(RegistryKey registryKey = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, regView))
                {
                    RegistryKey user = registryKey.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", false);
                    uninstallKeys.Add(user);
                    registryKey.Close();
                }
            }

            return uninstallKeys;
        }

        public static List<UninstallKey> GetAppUninstallKeys(string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, bool isWow6432Node, ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            // Each root is scanned and closed in turn into a single list, and a failure in one
            // root does not stop the others.
            List<RegistryKey> allUninstallKeys = GetAllUninstallKeys(isWow6432Node, installationBehavior);
            List<UninstallKey> uninstallKeyList = new List<UninstallKey>();

            foreach(RegistryKey uninstallKey in allUninstallKeys)
            {
                ProcessUninstallKey(uninstallKey, appName, excludeNamePattern, regexNamePattern, appVersion, majorVersion, uninstallKeyList);
            }

            return uninstallKeyList;
        }

        /// <summary>
        ///     Checks the uninstall keys up to 37 times, five seconds apart, until matching
        ///     keys are present (or absent, when not checking for presence).
        /// </summary>
        public static bool MonitorUninstallKey(AppSettings appSettings, bool checkForPresence)
        {
            int attempt = 0;
            // Attempts 0 to 36 give 37 checks, with a 5 second sleep after each failed check,
            // including the last one. A search that never succeeds therefore returns false after
            // about 185 seconds plus scan time.
            while(attempt <= 36)
            {
                // Logs only on odd attempts (1, 3, … 35), which is 18 messages at most.
                if((attempt & 1) == 1) // Bitwise style modulo 2 (odd/even).
                {
                    Logger.Write("Checking uninstall keys for match...", Logger.Severity.Information);
                }
                List<UninstallKey> filteredUninstallKeys = GetFilteredUninstallKeys(appSettings);
                // With checkForPresence, any match succeeds; without it, success needs the filter
                // to return nothing.
                if(checkForPresence ? filteredUninstallKeys.Count > 0 : filteredUninstallKeys.Count == 0)
                {
                    return true;
                }
                Thread.Sleep(5000);
                attempt++;
            }
            return false;
        }

        static string PadVersionString(string version)
        {
            if(string.IsNullOrWhiteSpace(version))
            {
                version = "0.0.0.0";
            }
            else
            {
                int count = version.ToCharArray().Count(v => v == '.');

                switch(count)
                {
                    case 3:
                        break;
                    case 0:
                        version = version + ".0.0.0";
                        break;
                    case 1:
                        version = version + ".0.0";
                        break;
                    case 2:
                        version = version + ".0";
                        break;
                    default:
                        version = "0.0.0.0";
                        break;
                }
            }

            return version;
        }

        static void ProcessMatchingUninstallKey(UninstallKey uninstallKeyObject, string appVersion, List<UninstallKey> uninstallKeyList)
        {
            string DisplayVersionOriginal = uninstallKeyObject.DisplayVersion;
            string DisplayVersionFromString = GetVersionFromString(DisplayVersionOriginal);
            uninstallKeyObject.DisplayVersion = DisplayVersionOriginal;
            Version installedVersion = Version.Parse(SanitizeVersionString(DisplayVersionFromString));
            string DisplayNameOriginal = uninstallKeyObject.DisplayName;
            string DisplayNameFromString = GetVersionFromString(DisplayNameOriginal);
            uninstallKeyObject.DisplayName = DisplayNameOriginal;
            Version installedDisplayNameVersion = Version.Parse(SanitizeVersionString(DisplayNameFromString));

            if(string.IsNullOrEmpty(uninstallKeyObject.DisplayVersion))
            {
                Logger.Write("Cannot find DisplayVersion in Registry", Logger.Severity.Information);

                if(!string.IsNullOrEmpty(DisplayNameFromString))
                    Logger.Write($"Will use {DisplayNameFromString} from DisplayName", Logger.Severity.Information);
                else
                    Logger.Write("Cannot extract version from DisplayName.", Logger.Severity.Information);
            }

            Version specifiedVersion = Version.Parse(SanitizeVersionString(appVersion));

            if(installedVersion.CompareTo(specifiedVersion) >= 0 || installedDisplayNameVersion.CompareTo(specifiedVersion) >= 0)
            {
                uninstallKeyList.Add(uninstallKeyObject);
            }
        }

        static void ProcessSubUninstallKey(RegistryKey productKey, string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, List<UninstallKey> uninstallKeyList)
        {
            UninstallKey uninstallKeyObject = new UninstallKey(productKey);
            bool isMatch = IsMatch(appName, excludeNamePattern, regexNamePattern, majorVersion, uninstallKeyObject);

            if(isMatch)
            {
                ProcessMatchingUninstallKey(uninstallKeyObject, appVersion, uninstallKeyList);
            }

            productKey.Close();
        }

        static void ProcessUninstallKey(RegistryKey uninstallKey, string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, List<UninstallKey> uninstallKeyList)
        {
            try
            {
                // The inner try keeps one unreadable product key from ending the scan. The outer
                // catch absorbs failures of the root itself, such as a null root, and keeps
                // whatever was already added.
                foreach(string subKeyName in uninstallKey.GetSubKeyNames())
                {
                    using(RegistryKey productKey = uninstallKey.OpenSubKey(subKeyName, false))
                    {
                        try
                        {
                            ProcessSubUninstallKey(productKey, appName, excludeNamePattern, regexNamePattern, appVersion, majorVersion, uninstallKeyList);
                        }
                        catch(Exception ex)
                        {
                            Logger.Write("An error occurred while searching for uninstall string. [UninstallHive: " + uninstallKey.Name + "] [KeyName: " + subKeyName + "] [Error: " + ex.Message + "]", Logger.Severity.Errors);
                        }
                    }
                }
            }
            catch
            {
                // do nothing.
            }
            finally
            {
                // The finally block closes the root even after a failed enumeration, and errors
                // while closing, such as on a null root, are ignored.
                try
                {
                    uninstallKey.Close();
                    uninstallKey.Dispose();
                }
                catch
                {
                    // do nothing.
                }
            }
        }

        static string SanitizeVersionString(string version)
        {
            // Each part becomes an int. Parts too big for int but valid as long become
            // int.MaxValue, and anything else becomes 0. For example, "1.99999999999.x" pads to
            // four parts and ends as "1.2147483647.0.0".
            version = PadVersionString(version);
            List<int> newVersionParts = new List<int>();
            string[] versionParts = version.Split('.');

            foreach(string versionPart in versionParts)
            {
                if(int.TryParse(versionPart, out _))
                {
                    newVersionParts.Add(int.Parse(versionPart));
                }
                else
                {
                    if(long.TryParse(versionPart, out _))
                    {
                        Logger.Write($"Version part [{versionPart}] failed to validate as 32-bit integer. Defaulting to Int32.MaxValue [{int.MaxValue}]", Logger.Severity.Warning);
                        newVersionParts.Add(int.MaxValue);
                    }
                    else
                    {
                        Logger.Write($"Version part [{versionPart}] failed to validate as 64-bit integer. Defaulting to 0", Logger.Severity.Warning);
                        newVersionParts.Add(0);
                    }
                }
            }

            return string.Join(".", newVersionParts);
        }

        /// <summary>
        /// Turns a LIKE-style pattern into an anchored, whole-string regex in which % matches any
        /// run and _ matches one character. For example, "App_1.%" escapes to "App_1\.%" and yields
        /// "^App.1\..*$".
        /// </summary>
        static string GetRegExpPattern(string pattern) =>
            "^" + EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".") + "$";

        static string EscapeCharacters(string pattern)
        {
            // Only these metacharacters get a backslash, and % and _ are left alone so that they
            // can be turned into wildcards afterwards.
            string[] toBeEscaped = new string[] { "^", "$", "(", ")", "<", ">", "{", "|", "*", "?", ".", "+" };

            foreach(string escapedChar in toBeEscaped)
            {
                pattern = pattern.Replace(escapedChar, @"\" + escapedChar);
            }
            return pattern;
        }

        /// <summary>
        /// Underscores and hyphens become dots first, so "App_2_5" is searched as "App.2.5" and
        /// yields "2.5".
        /// </summary>
        static string GetVersionFromString(string stringWithVersion)
        {
            string result = string.Empty;

            try
            {
                stringWithVersion = stringWithVersion.Replace("_", ".").Replace("-", ".");

                // This matches two to four dot-separated digit groups.
                MatchCollection matches = Regex.Matches(stringWithVersion, @"\d+\.\d+(\.\d+)?(\.\d+)?");

                if(matches.Count > 0)
                {
                    foreach(Match match in matches)
                    {
                        // The longest match wins, and ties keep the earliest. For example, "Tool
                        // 1.2 build 10.0.19041.1" yields "10.0.19041.1".
                        if(string.IsNullOrEmpty(result) || match.Value.Length > result.Length)
                        {
                            result = match.Value;
                        }
                    }
                }

                // Dirty workaround to catch bad parsing and return string.Empty so we will move on to other fall-back auto-detection methods.
                if(result.Length > 30)
                {
                    return string.Empty;
                }
            }
            catch(Exception)
            {
                // Null input throws on Replace and ends here with string.Empty.
                return string.Empty;
            }
            return result;
        }

        public static bool IsMatch(string includeNamePattern, string excludeNamePattern, string regexNamePattern, string versionPattern, UninstallKey candidate)
        {
            // Include App Name will default nearly always to wildcard since we have separate parameters for pattern matching.
            bool includeMatch = Regex.IsMatch(candidate.DisplayName, GetRegExpPattern(includeNamePattern), RegexOptions.IgnoreCase);

            // Default to pass exclusion filter.
            bool excludeMatch = true;

            // Default as we will evaluate the default major version pattern which is wildcard to all versions matched.
            bool versionMatch = true;

            if(!string.IsNullOrEmpty(excludeNamePattern))
            {
                // A name matching the exclude pattern fails the candidate even if it was included;
                // for example, "%Beta%" rejects "App Beta 2".
                excludeMatch = !Regex.IsMatch(candidate.DisplayName, GetRegExpPattern(excludeNamePattern), RegexOptions.IgnoreCase);
            }

            if(!string.IsNullOrEmpty(regexNamePattern))
            {
                // The raw regex only widens inclusion: it is OR-ed with the wildcard pattern and
                // is not escaped.
                includeMatch = includeMatch || Regex.IsMatch(candidate.DisplayName, regexNamePattern, RegexOptions.IgnoreCase);
            }

            if(!String.Equals(versionPattern, "%"))
            {
                // The pattern must match the whole DisplayVersion, so "5%" accepts "5.2.1" and
                // also "51.0".
                versionMatch = Regex.IsMatch(candidate.DisplayVersion, GetRegExpPattern(versionPattern), RegexOptions.IgnoreCase);
            }

            return includeMatch && excludeMatch && versionMatch;
        }
    }
}
