/*
 * Finds installed applications by scanning the Windows Uninstall registry keys and picks the
 * command used to remove them. GetFilteredUninstallKeys chooses the 32-bit and/or 64-bit registry
 * views, and GetAllUninstallKeys opens the per-user and machine Uninstall keys.
 * ProcessUninstallKey passes each product subkey through IsMatch (wildcard and regex name filters
 * plus a version pattern) and a minimum-version check, appending hits to one shared list.
 * ResolveUninstallString selects a command from that list, and MonitorUninstallKey repeats the
 * search until matches appear or disappear.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Management;
using System.Text.RegularExpressions;
using System.Threading;

using Microsoft.Win32;
namespace BeldaVia
{
	public static class UninstallKeyHelper
    {
        /// <summary>
        /// Returns an empty string for an empty list. Entries whose SystemComponent is not 1 are
        /// preferred; within that set the first non-empty QuietUninstallString wins, and otherwise
        /// the first entry's UninstallString is used even if it is empty.
        /// </summary>
        public static string ResolveUninstallString(List<UninstallKey> uninstallKeyList)
        {
            var uninstallString = string.Empty;

            if (uninstallKeyList.Any())
            {
                var systemComponentFalseList = uninstallKeyList.Where(arpUninstall => arpUninstall.SystemComponent != 1).ToList();

                if (systemComponentFalseList.Any())
                {
                    var uninstallKeyItem = systemComponentFalseList.FirstOrDefault(arpUninstall => !string.IsNullOrEmpty(arpUninstall.QuietUninstallString));

                    if (uninstallKeyItem != null)
                    {
                        uninstallString = uninstallKeyItem.QuietUninstallString;
                        Logger.Write(string.Format("QuietUninstallString found. This will be used instead of UninstallString."), Logger.Severity.Information);
                    }
                    else
                    {
                        uninstallString = systemComponentFalseList[0].UninstallString;
                    }
                }
                else
                {
                    // Reached only when every entry has SystemComponent = 1, so the same rule is
                    // applied to the whole list.
                    var uninstallKeyItem = uninstallKeyList.FirstOrDefault(arpUninstall => !string.IsNullOrEmpty(arpUninstall.QuietUninstallString));

                    if (uninstallKeyItem != null)
                    {
                        uninstallString = uninstallKeyItem.QuietUninstallString;
                        Logger.Write(string.Format("QuietUninstallString found. This will be used instead of UninstallString."), Logger.Severity.Information);
                    }
                    else
                    {
                        uninstallString = uninstallKeyList[0].UninstallString;
                    }
                }
            }

            return uninstallString;
        }

        /// <summary>
        /// 32-bit results are added before 64-bit ones, so callers that take the first entry favour
        /// the 32-bit view.
        /// </summary>
        internal static List<UninstallKey> GetFilteredUninstallKeys(AppSettings appSettings)
        {
            List<UninstallKey> uninstallKeysFound = new List<UninstallKey>();

            if (appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Target32Bit || appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.TargetDefault)
            {
                var arp32UninstallKeys = GetAppUninstallKeys(appSettings.ApplicationNameFilter,
                appSettings.ApplicationNameExclude,
                appSettings.ApplicationRegExNameFilter,
                appSettings.ApplicationVersionFilter,
                appSettings.ApplicationMajorVersionFilter,
                true, appSettings.InstallationBehavior);

                uninstallKeysFound.AddRange(arp32UninstallKeys);
            }

            // On a 32-bit operating system with Target64Bit, nothing is searched and the result is
            // empty.
            if (Environment.Is64BitOperatingSystem)
            {
                if (appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.Target64Bit || appSettings.SQLSearchTargets == ScriptRunnerEnums.SQLSearchTargets.TargetDefault)
                {
                    var arp64UninstallKeys = GetAppUninstallKeys(appSettings.ApplicationNameFilter,
                        appSettings.ApplicationNameExclude,
                        appSettings.ApplicationRegExNameFilter,
                        appSettings.ApplicationVersionFilter,
                        appSettings.ApplicationMajorVersionFilter,
                        false, appSettings.InstallationBehavior);

                    uninstallKeysFound.AddRange(arp64UninstallKeys);
                }
            }

            return uninstallKeysFound;
        }

        /// <summary>
        /// Prefixes each listed regex metacharacter with a backslash so that names match literally;
        /// '%' and '_' are left for GetRegExpPattern to turn into wildcards.
        /// </summary>
        private static string EscapeCharacters(string pattern)
        {
            string[] rexEscapeChars = new string[] { "^", "$", "(", ")", "<", ">", "{", "|", "*", "?", ".", "+" };
            foreach (string escChar in rexEscapeChars)
            {
                pattern = pattern.Replace(escChar, "\\" + escChar);
            }
            return pattern;
        }

        /// <summary>
        /// The returned keys stay open after their base keys are disposed, and ProcessUninstallKey
        /// closes each one. An element is null when OpenSubKey finds no Uninstall key;
        /// ProcessUninstallKey's catch absorbs that case.
        /// </summary>
        private static List<RegistryKey> GetAllUninstallKeys(bool isWow6432Node, ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            List<RegistryKey> uninstallKeys = new List<RegistryKey>();

            if (installationBehavior == ScriptRunnerEnums.InstallationBehavior.User || installationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
            {
                // The current-user hive is always opened through the 64-bit view, whatever
                // isWow6432Node says.
                using (RegistryKey userHive = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64))
                {
                    var innerUserHive = userHive.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", false);
                    uninstallKeys.Add(innerUserHive);
                    userHive.Close();
                }
            }

            if (installationBehavior == ScriptRunnerEnums.InstallationBehavior.System || installationBehavior == ScriptRunnerEnums.InstallationBehavior.Any)
            {
                // isWow6432Node selects the 32-bit view, which Windows redirects to the
                // WOW6432Node copy of the key.
                using (RegistryKey computerHive = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, isWow6432Node ? RegistryView.Registry32 : RegistryView.Registry64))
                {
                    var innerComputerHive = computerHive.OpenSubKey(@"SOFTWARE\Microsoft\Windows\CurrentVersion\Uninstall", false);
                    uninstallKeys.Add(innerComputerHive);
                    computerHive.Close();
                }
            }

            return uninstallKeys;
        }

        /// <summary>
        /// Matches from the selected hives are collected into one new list, with user entries first
        /// and machine entries second.
        /// </summary>
        public static List<UninstallKey> GetAppUninstallKeys(string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, bool isWow6432Node, ScriptRunnerEnums.InstallationBehavior installationBehavior)
        {
            var uninstallKeys = GetAllUninstallKeys(isWow6432Node, installationBehavior);

            List<UninstallKey> uninstallKeyList = new List<UninstallKey>();

            foreach (RegistryKey uninstallKey in uninstallKeys)
            {
                ProcessUninstallKey(uninstallKey, appName, excludeNamePattern, regexNamePattern, appVersion, majorVersion, uninstallKeyList);
            }
            return uninstallKeyList;
        }

        /// <summary>
        /// Turns a SQL LIKE-style pattern into an anchored regex: "App.Name_%" becomes
        /// "^App\.Name..*$", so '%' matches any run, '_' matches one character, and the literal dot
        /// stays escaped. Escaping must come first, or the inserted dots would be escaped too.
        /// </summary>
        private static string GetRegExpPattern(string pattern)
        {
            return "^" + EscapeCharacters(pattern).Replace("%", ".*").Replace("_", ".") + "$";
        }

        /// <summary>
        /// Returns the longest run of two to four dot-separated numbers. It returns an empty string
        /// when none is found, when the result exceeds 30 characters, or when the input throws, as
        /// a null value does.
        /// </summary>
        private static string GetVersionFromString(string stringWithVersion)
        {
            string detectedVersion = string.Empty;

            try
            {
                // Underscores and hyphens count as separators: "App_2-1" becomes "App.2.1" and
                // yields "2.1".
                stringWithVersion = stringWithVersion.Replace("_", ".").Replace("-", ".");
                MatchCollection stringAsVersionArray = Regex.Matches(stringWithVersion, @"\d+\.\d+(\.\d+)?(\.\d+)?");

                if (stringAsVersionArray.Count > 0)
                {
                    foreach (Match stringAsVersion in stringAsVersionArray)
                    {
                        if (string.IsNullOrEmpty(detectedVersion) || stringAsVersion.Value.Length > detectedVersion.Length)
                        {
                            detectedVersion = stringAsVersion.Value;
                        }
                    }
                }

                if (detectedVersion.Length > 30)
                {
                    return string.Empty;
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }

            return detectedVersion;
        }

        /// <summary>
        /// A candidate matches when its DisplayName fits the wildcard include pattern or the raw
        /// regex, does not fit the exclude pattern, and its DisplayVersion fits versionPattern. A
        /// null DisplayName, or a null DisplayVersion when it is tested, makes Regex.IsMatch throw,
        /// and the per-key catch in ProcessUninstallKey logs that.
        /// </summary>
        public static bool IsMatch(string includeNamePattern, string excludeNamePattern, string regexNamePattern, string versionPattern, UninstallKey candidate)
        {
            bool nameMatch = System.Text.RegularExpressions.Regex.IsMatch(candidate.DisplayName, GetRegExpPattern(includeNamePattern), RegexOptions.IgnoreCase);
            bool nameNoMatch = true;
            bool versionMatch = true;

            //If exclude pattern is specified, then filter out applicable candidates
            if (!string.IsNullOrEmpty(excludeNamePattern))
            {
                nameNoMatch = !System.Text.RegularExpressions.Regex.IsMatch(candidate.DisplayName, GetRegExpPattern(excludeNamePattern), RegexOptions.IgnoreCase);
            }

            //If regex pattern is specified, then additionally filter based on user's regex
            if (!string.IsNullOrEmpty(regexNamePattern))
            {
                // The raw regex widens the include match rather than narrowing it.
                nameMatch = nameMatch || System.Text.RegularExpressions.Regex.IsMatch(candidate.DisplayName, regexNamePattern, RegexOptions.IgnoreCase);
            }

            //if NOT (version = "%"), then evaluate with additional criteria (version) to qualify as a match.
            if (!string.Equals(versionPattern, "%"))
            {
                // versionPattern uses the same wildcards, so "12%" matches DisplayVersion
                // "12.0.1".
                versionMatch = System.Text.RegularExpressions.Regex.IsMatch(candidate.DisplayVersion, GetRegExpPattern(versionPattern), RegexOptions.IgnoreCase);
            }

            return (nameMatch && nameNoMatch && versionMatch);
        }

        /// <summary>
        /// Polls up to 37 times, 5 seconds apart, for the presence (checkForPresence true) or
        /// absence of matches. It returns true as soon as the condition holds and false after
        /// roughly three minutes, because the sleep also follows the last failed check.
        /// </summary>
        public static bool MonitorUninstallKey(AppSettings appSettings, bool checkForPresence)
        {
            for (int i = 0; i <= 36; i++)
            {
                // Only odd passes are logged, so the message appears at most 18 times.
                if ((i & 1) == 1)
                {
                    Logger.Write(string.Format("Checking uninstall keys for match..."), Logger.Severity.Information);
                }

                var uninstallKeysFound = GetFilteredUninstallKeys(appSettings);

                if ((checkForPresence ? uninstallKeysFound.Count > 0 : uninstallKeysFound.Count == 0))
                {
                    return true;
                }

                Thread.Sleep(5000);
            }
            return false;
        }

        private static string PadVersionString(string version)
        {
            if (!string.IsNullOrWhiteSpace(version))
            {
                var versionParts = version.ToCharArray().Count(v => v == '.');

                switch (versionParts)
                {
                    case 1:
                        version += ".0.0";
                        break;

                    case 2:
                        version += ".0";
                        break;

                    case 3:
                        break;

                    case 0:
                        version += ".0.0.0";
                        break;

                    default:
                        version = "0.0.0.0";
                        break;
                }
            }
            else
            {
                version = "0.0.0.0";
            }

            return version;
        }

        private static void ProcessMatchingUninstallKey(UninstallKey uninstallKeyObject, string appVersion, List<UninstallKey> uninstallKeyList)
        {
            var versionFromDisplayVersion = uninstallKeyObject.DisplayVersion;
            var normalizedVersionFromDisplayVersion = GetVersionFromString(versionFromDisplayVersion);
            uninstallKeyObject.DisplayVersion = versionFromDisplayVersion;

            // SanitizeVersionString always yields four integer parts, so parsing does not fail on
            // the number of parts.
            var displayVersionNumber = Version.Parse(SanitizeVersionString(normalizedVersionFromDisplayVersion));

            var versionFromDisplayName = uninstallKeyObject.DisplayName;

            var normalizedVersionFromDisplayName = GetVersionFromString(versionFromDisplayName);
            uninstallKeyObject.DisplayName = versionFromDisplayName;

            Version displayNameVersionNumber = Version.Parse(SanitizeVersionString(normalizedVersionFromDisplayName));

            // Logging only; the comparison below still uses both extracted versions.
            if (string.IsNullOrEmpty(uninstallKeyObject.DisplayVersion))
            {
                Logger.Write(string.Format("Cannot find DisplayVersion in Registry"), Logger.Severity.Information);
                if (!string.IsNullOrEmpty(normalizedVersionFromDisplayName))
                {
                    Logger.Write(string.Format("Will use {0} from DisplayName", normalizedVersionFromDisplayName), Logger.Severity.Information);
                }
                else
                {
                    Logger.Write(string.Format("Cannot extract version from DisplayName."), Logger.Severity.Information);
                }
            }

            Version appVersionNumber = Version.Parse(SanitizeVersionString(appVersion));

            if (displayVersionNumber.CompareTo(appVersionNumber) >= 0 || displayNameVersionNumber.CompareTo(appVersionNumber) >= 0)
            {
                uninstallKeyList.Add(uninstallKeyObject);
            }
        }

        private static void ProcessSubUninstallKey(RegistryKey productKey, string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, List<UninstallKey> uninstallKeyList)
        {
            UninstallKey uninstallKeyObject = new UninstallKey(productKey);
            // majorVersion is the pattern tested against DisplayVersion, while appVersion is the
            // minimum checked afterwards.
            if (IsMatch(appName, excludeNamePattern, regexNamePattern, majorVersion, uninstallKeyObject))
            {
                ProcessMatchingUninstallKey(uninstallKeyObject, appVersion, uninstallKeyList);
            }

            productKey.Close();
        }

        /// <summary>
        /// Owns uninstallKey and closes it in finally. A failure on one product subkey is logged
        /// and the loop continues; a failure reading the subkey names, including a null key, is
        /// swallowed and yields no entries.
        /// </summary>
        private static void ProcessUninstallKey(RegistryKey uninstallKey, string appName, string excludeNamePattern, string regexNamePattern, string appVersion, string majorVersion, List<UninstallKey> uninstallKeyList)
        {
            try
            {
                var keyNames = uninstallKey.GetSubKeyNames();

                foreach (string keyName in keyNames)
                {
                    using (RegistryKey productKey = uninstallKey.OpenSubKey(keyName, false))
                    {
                        try
                        {
                            ProcessSubUninstallKey(productKey, appName, excludeNamePattern, regexNamePattern, appVersion, majorVersion, uninstallKeyList);
                        }
                        catch (Exception ex)
                        {
                            Logger.Write(string.Format("An error occurred while searching for uninstall string. [UninstallHive: {0}] [KeyName: {1}] [Error: {2}]", uninstallKey.Name, keyName, ex.Message), Logger.Severity.Errors);
                        }
                    }
                }
            }
            catch { }
            finally
            {
                try
                {
                    uninstallKey.Close();
                    uninstallKey.Dispose();
                }
                catch { }
            }
        }

        /// <summary>
        /// Each part is kept if it fits an int, clamped to int.MaxValue if it fits only a long, and
        /// set to 0 otherwise: "3.abc.99999999999" pads to "3.abc.99999999999.0" and becomes
        /// "3.0.2147483647.0".
        /// </summary>
        private static string SanitizeVersionString(string version)
        {
            var versionPaddedZeroes = PadVersionString(version);
            var versionParts = new List<int>();

            foreach (var part in versionPaddedZeroes.Split('.'))
            {
                if (int.TryParse(part, out int convertedVersionPart))
                {
                    versionParts.Add(int.Parse(part));
                    continue;
                }

                if (long.TryParse(part, out long convertedVersionPart2))
                {
                    Logger.Write($"Version part [{part}] failed to validate as 32-bit integer. Defaulting to Int32.MaxValue [{int.MaxValue}]", Logger.Severity.Warning);
                    versionParts.Add(int.MaxValue);
                    continue;
                }

                Logger.Write($"Version part [{part}] failed to validate as 64-bit integer. Defaulting to 0", Logger.Severity.Warning);
                versionParts.Add(0);
            }

            return string.Join(".", versionParts);
        }
    }
}
