/*
 * Gathers the settings a PowerShell detection or requirement script needs for one package, taking
 * them from the package's update metadata and its matching search pattern. The main constructor
 * fills every property in one pass, and the second constructor also sets Purpose. SQL LIKE
 * wildcards in the search filters are rewritten as PowerShell wildcards. ResolveRegKeyDetection
 * turns the registry checks into a condition fragment that can be appended to a script's test.
 */
using AlroRex.Services.Interfaces;
using PelbeFen;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using Microsoft.UpdateServices.Administration;
using evlaDex.Shared.Enums;
using TorriLor;
using static PelbeFen.Enums;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace NorviNor
{
    public class PowershellDetectionScriptInfo
    {
        public string AppVersion { get; set; } = string.Empty;

        public string AppVersionFilter { get; set; } = "*";
        public string MsiCode { get; set; } = string.Empty;
        public List<RegistryDetection> RegKeyDetection { get; set; } = new List<RegistryDetection>();
        public string SqlSearchExclude { get; set; } = string.Empty;
        public string SqlSearchInclude { get; set; } = string.Empty;
        public string RegexAppToSearch { get; set; } = string.Empty;
        public string Architecture { get; set; } = "Both";
        public InstallationBehavior InstallationBehavior { get; set; } = InstallationBehavior.System;

        public PowershellDetectionScriptInfo(Package package, IApplicableArchitectureService applicableArchitectureService)
        {
            AppVersion = package.Sdp.Title.ExtractReleaseNumber();

            // The skip flag takes priority. MSI, MSP, and EXE packages that use the uninstall
            // string expect MSI-style registry entries, and every other type expects Exe.
            if (package.MatchingSearchPattern.SkipRegistryKeyValidation)
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Any;
            }
            else if (package.Sdp.GetInstallableItemType() == InstallableItemType.MSI
                || package.Sdp.GetInstallableItemType() == InstallableItemType.MSP
                || (package.Sdp.GetInstallableItemType() == InstallableItemType.EXE && package.MatchingSearchPattern.UseUninstallString))
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Msi;
            }
            else
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Exe;
            }

            if (package.Sdp.GetInstallableItemType() == InstallableItemType.MSI)
            {
                // Only the first installable item is read, and the cast relies on an MSI item type
                // being a WindowsInstallerItem.
                WindowsInstallerItem msiItem = (WindowsInstallerItem)package.Sdp.InstallableItems[0];
                // A doubled brace is a literal brace in an interpolated string, so a product code
                // ABC becomes "{ABC}".
                MsiCode = $"{{{msiItem.WindowsInstallerProductCode}}}";
            }

            // This runs after the MSI step, so the skip flag clears any code set above.
            if (package.MatchingSearchPattern.SkipMsiCodeValidation)
            {
                MsiCode = string.Empty;
            }

            // Turns SQL LIKE wildcards into PowerShell ones: % (any run) becomes * and _ (one
            // character) becomes ?, so "Foo%_1" becomes "Foo*?1".
            SqlSearchExclude = package.MatchingSearchPattern.SqlSearchExclude.Replace("%", "*").Replace("_", "?");
            SqlSearchInclude = package.MatchingSearchPattern.SqlSearchInclude.Replace("%", "*").Replace("_", "?");
            InstallationBehavior = package.MatchingSearchPattern.AppInstallBehavior;
            AppVersionFilter = package.MatchingSearchPattern.SqlSearchVersionInclude.Replace("%", "*").Replace("_", "?");
            RegKeyDetection.AddRange(package.MatchingSearchPattern.RegKeyDetection);
            SystemComponent = package.MatchingSearchPattern.SystemComponent;
            RegexAppToSearch = package.MatchingSearchPattern.RegexAppToSearch;
            ApplicationRequirementArchitecture inferedDiscoveryArchitecture = applicableArchitectureService.InferDetectionArchitectureFromPackage(package);
            switch (inferedDiscoveryArchitecture)
            {
                case ApplicationRequirementArchitecture.x64:
                    Architecture = "x64";
                    break;
                case ApplicationRequirementArchitecture.x86:
                    Architecture = "x86";
                    break;
                // ARM64 is written as "x64", so the script treats it as a 64-bit target.
                case ApplicationRequirementArchitecture.ARM64:
                    Architecture = "x64";
                    break;
                // Any other inferred value falls back to "Both".
                default:
                    Architecture = "Both";
                    break;
            }
        }

        /// <summary>
        /// Chains to the main constructor, so every property is filled before Purpose is set.
        /// </summary>
        public PowershellDetectionScriptInfo(Package package, ScriptPurpose purpose, IApplicableArchitectureService applicableArchitectureService) : this(package, applicableArchitectureService)
        {
            Purpose = purpose;
        }

        public ScriptPurpose Purpose { get; set; }
        public int? SystemComponent { get; set; }

        public RegistryKeyValidation ExpectedRegistryKeyType { get; set; }
        public InstallableItemType InstallableItemType { get; set; }

        public enum RegistryKeyValidation
        {
            Msi,
            Exe,
            Any
        }

        public enum ScriptPurpose
        {
            Detection,
            Requirement
        }

        /// <summary>
        /// Returns an empty string when there are no entries. Otherwise the result begins with
        /// "-and" so it can be placed straight after an existing condition. One entry with value
        /// Ver, operator description -eq and data 1 yields -and(gp -Pa "path" -N 'Ver' -ea
        /// $t).'Ver'-eq'1'.
        /// </summary>
        public string ResolveRegKeyDetection()
        {
            string regKeyDetect = string.Empty;
            StringBuilder regKeyTestCondition = new StringBuilder();
            if (RegKeyDetection.Any())
            {
                regKeyTestCondition.Append("-and");
                foreach (var item in RegKeyDetection)
                {
                    regKeyTestCondition.Append($"(gp -Pa \"{item.GetFullRegistryKeyPath()}\" -N '{item.RegistryValue}' -ea $t).'{item.RegistryValue}'{item.TestComparisonOperator.GetDescription()}'{item.RegistryData}'-and");
                }
                regKeyDetect = regKeyTestCondition.ToString();
                // Every entry appends a trailing "-and", so the last four characters are cut to
                // leave a complete expression.
                if (regKeyDetect.EndsWith("-and"))
                {
                    regKeyDetect = regKeyDetect.Substring(0, regKeyDetect.Length - 4);
                }
            }

            return regKeyDetect;
        }
    }
}
