/*
 * Builds the settings for a PowerShell detection or requirement script from a package. The
 * constructor reads the package's installable item type and its matching search pattern to set the
 * expected registry key kind, MSI product code, wildcard filters, install behavior and
 * architecture. ResolveRegKeyDetection then turns the registry detection entries into a PowerShell
 * condition fragment. The three-argument constructor runs the two-argument one first and sets
 * Purpose only afterwards.
 */
using Microsoft.UpdateServices.Administration;
using AlroRex.Services.Interfaces;
using PelbeFen;
using TorriLor;
using TordeNia;
using evlaDex.Shared.Enums;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using static PelbeFen.Enums;

namespace NorviNor
{
    public class PowershellDetectionScriptInfo
    {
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

        public string AppVersion { get; set; } = string.Empty;

        public string AppVersionFilter { get; set; } = "*";

        /// <summary>
        /// Setting the msi code of the installable items is auto populated.
        /// </summary>
        public string MsiCode { get; set; } = string.Empty;

        public List<RegistryDetection> RegKeyDetection { get; set; } = new();

        public string SqlSearchExclude { get; set; } = string.Empty;

        public string SqlSearchInclude { get; set; } = string.Empty;

        /// <summary>
        /// Regex pattern to match the display name against
        /// </summary>
        public string RegexAppToSearch { get; set; } = string.Empty;

        public PowershellDetectionScriptInfo(Package package, IApplicableArchitectureService applicableArchitectureService)
        {
            AppVersion = package.Sdp.Title.ExtractReleaseNumber();

            // The skip flag wins over the item type. Because && binds tighter than ||, Unknown
            // counts as Msi only when UseUninstallString is also set, while WindowsInstaller and
            // Custom always do.
            if (package.MatchingSearchPattern.SkipRegistryKeyValidation)
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Any;
            }
            else if (package.Sdp.GetInstallableItemType() is InstallableItemType.WindowsInstaller
                     || package.Sdp.GetInstallableItemType() is InstallableItemType.Custom
                     || package.Sdp.GetInstallableItemType() is InstallableItemType.Unknown && package.MatchingSearchPattern.UseUninstallString)
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Msi;
            }
            else
            {
                ExpectedRegistryKeyType = RegistryKeyValidation.Exe;
            }

            if (package.Sdp.GetInstallableItemType() is InstallableItemType.WindowsInstaller)
            {
                // Only the first installable item supplies the product code. The tripled braces
                // emit literal braces, so a code ABC becomes {ABC}.
                var winInst = (WindowsInstallerItem)package.Sdp.InstallableItems[0]; //just take the first one
                MsiCode = $"{{{winInst.WindowsInstallerProductCode}}}";
            }

            // This runs after the code is set, so the skip flag clears it even for Windows
            // Installer packages.
            if (package.MatchingSearchPattern.SkipMsiCodeValidation)
            {
                MsiCode = string.Empty;
            }

            // SQL LIKE wildcards become PowerShell -like wildcards, so "Foo%_1" becomes "Foo*?1".
            SqlSearchExclude = package.MatchingSearchPattern.SqlSearchExclude.Replace("%", "*").Replace("_", "?");
            SqlSearchInclude = package.MatchingSearchPattern.SqlSearchInclude.Replace("%", "*").Replace("_", "?");
            InstallationBehavior = package.MatchingSearchPattern.AppInstallBehavior;
            AppVersionFilter = package.MatchingSearchPattern.SqlSearchVersionInclude.Replace("%", "*").Replace("_", "?");
            // Appends to the list created by the property initializer rather than replacing it.
            RegKeyDetection.AddRange(package.MatchingSearchPattern.RegKeyDetection);
            SystemComponent = package.MatchingSearchPattern.SystemComponent;
            RegexAppToSearch = package.MatchingSearchPattern.RegexAppToSearch;

            var velverenApplicableArchitecture = applicableArchitectureService.InferDetectionArchitectureFromPackage(package);
            // ARM64 maps to "x64". Any value not listed falls to "Both", the same as the
            // property's initial value.
            switch (velverenApplicableArchitecture)
            {
                case Enums.ApplicationRequirementArchitecture.x64:
                    Architecture = "x64";
                    break;
                case Enums.ApplicationRequirementArchitecture.x86:
                    Architecture = "x86";
                    break;
                case Enums.ApplicationRequirementArchitecture.ARM64:
                    Architecture = "x64";
                    break;
                default:
                    Architecture = "Both";
                    break;
            }
        }

        /// <summary>
        /// Because the chained constructor runs first, Purpose stays Detection (the enum's zero
        /// value) when the other constructor is used alone.
        /// </summary>
        public PowershellDetectionScriptInfo(Package package, ScriptPurpose purpose, IApplicableArchitectureService applicableArchitectureService) : this(package, applicableArchitectureService)
        {
            Purpose = purpose;
        }

        public ScriptPurpose Purpose { get; set; }

        public string Architecture { get; set; } = "Both";

        public int? SystemComponent { get; set; }

        public ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.Default;

        public RegistryKeyValidation ExpectedRegistryKeyType { get; set; }

        public InstallableItemType InstallableItemType { get; set; }

        ///<summary>
        /// Build partial detection/requirement rules from existing registry detection objects 
        ///</summary>
        public string ResolveRegKeyDetection()
        {
            // With no registry entries the method returns an empty string, so callers can append
            // the result unconditionally.
            var regKeyDetection = string.Empty;
            var sb = new StringBuilder();

            if (RegKeyDetection.Any())
            {
                // The leading -and lets the fragment follow an existing condition. Each entry also
                // ends in -and, and the last one is trimmed below, so two entries A and B give
                // "-and(A)-and(B)".
                sb.Append("-and");

                // Each entry reads the named value at the key path with gp, then takes that same
                // property from the result. It compares that property to the quoted RegistryData
                // using the operator text from the enum's description.
                foreach (var regEntry in RegKeyDetection)
                {
                    //BUILD: (gp -Pa "HKLM:\software\MyApp" -N 'Version1').'Version2'-gt '1.100'-and

                    sb.Append("(gp -Pa \"" + regEntry.GetFullRegistryKeyPath() + "\" -N '" + regEntry.RegistryValue + "' -ea $t)." + "'" + regEntry.RegistryValue + "'" + regEntry.TestComparisonOperator.GetDescription() + "'" + regEntry.RegistryData + "'" + "-and");
                }

                regKeyDetection = sb.ToString();

                // Whenever the list is non-empty the loop leaves a trailing -and, and removing its
                // four characters keeps the expression valid.
                if (regKeyDetection.EndsWith("-and"))
                {
                    regKeyDetection = regKeyDetection.Substring(0, regKeyDetection.Length - 4);
                }
            }

            return regKeyDetection;
        }
    }
}
