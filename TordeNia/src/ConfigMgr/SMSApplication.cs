/*
 * Models an application to be created, taking its title, search pattern and source folder at
 * construction and everything else through defaulted properties. The constructor derives Version
 * from the title and converts the search pattern from SQL wildcards; CheckRequisites repeats the
 * pattern and version checks for values changed later. SmsApplicationDTO is a separate flat record
 * of an existing application's counts and release data.
 */
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using PelbeFen;
using TorriLor;
using System;
using System.Collections.Generic;
using System.Drawing;

namespace TordeNia.ConfigMgr
{
    public class SmsApplication
    {
        public SmsApplication(string title, string sqlSearchInclude, string folderPath) {
            // The release number must be found in the title; if none is found, construction fails
            // with ArgumentOutOfRangeException before the other arguments are checked.
            var versionFromTitle = title.ExtractReleaseNumber();

            if (string.IsNullOrEmpty(versionFromTitle)) {
                throw new ArgumentOutOfRangeException(nameof(versionFromTitle));
            }

            if (string.IsNullOrEmpty(title)) {
                throw new ArgumentNullException(nameof(title));
            }

            if (string.IsNullOrEmpty(sqlSearchInclude)) {
                throw new ArgumentNullException(nameof(sqlSearchInclude));
            }

            if (string.IsNullOrEmpty(folderPath)) {
                throw new ArgumentNullException(nameof(folderPath));
            }

            this.Title = title;
            // Turns SQL LIKE wildcards into glob ones, so a pattern such as Foo%Bar_ becomes
            // Foo*Bar?; SqlSearchExclude and SqlSearchVersionInclude are stored as given, so the
            // latter's default stays %.
            this.SqlSearchInclude = sqlSearchInclude.Replace("%", "*").Replace("_", "?");
            // At construction Version is taken from the title, not supplied separately.
            this.Version = versionFromTitle;
            this.SourcePath = folderPath;
        }

        /// <summary>
        /// AdminCategories and UserCategories have no setters, so callers fill these lists rather
        /// than replacing them.
        /// </summary>
        public List<string> AdminCategories { get; } = new List<string>();
        public bool AllowAppTaskSequence { get; set; } = true;
        public bool AllowDPFromSiteDefaultBoundary { get; set; } = true;
        public bool AllowUserInteraction { get; set; }
        public ApplicableArchitectures ApplicableArchitectures { get; set; }
        public OSArchitecture Architecture { get; set; } = OSArchitecture.Both;
        public bool CanBeUninstalled { get; set; }
        public string CustomLocalizedName { get; set; } = string.Empty;
        public string Description { get; set; } = string.Empty;
        public string Documentation { get; set; } = string.Empty;
        public int EstimatedRuntime { get; set; } = 5;
        public bool EnforceSecurityScopes { get; set; }
        public string IconUrl { get; set; } = string.Empty;
        public Bitmap Icon { get; set; } = null;
        public bool IsDowngradedApp { get; set; }
        public bool IsFeatured { get; set; }
        public ScriptRunnerEnums.InstallationBehavior InstallationBehavior { get; set; } = ScriptRunnerEnums.InstallationBehavior.System;
        public string Keywords { get; set; } = string.Empty;
        public string KillProcess { get; set; } = string.Empty;
        public string Language { get; set; } = "en";
        public Enums.LogonRequirement LogonRequirement { get; set; } = Enums.LogonRequirement.LoggedOnOrOff;
        public string Manufacturer { get; set; } = string.Empty;
        public int MaxRuntime { get; set; } = 120;
        public string MsiProductCode { get; set; } = string.Empty;
        public Enums.OSRequirement OSRequirement { get; set; }
        public string PackageID { get; set; } = string.Empty;
        public string PowerShellDetectionScript { get; set; } = string.Empty;
        public string PrivacyUrl { get; set; } = string.Empty;
        public Enums.ProgramVisibility ProgramVisibility { get; set; } = Enums.ProgramVisibility.Normal;
        public Enums.RestartBehavior RestartBehavior { get; set; }
        public bool RemoveAppVersion { get; set; }
        public List<RegistryDetection> RegKeyDetection { get; set; } = new List<RegistryDetection>();
        public List<ReturnCodeEntry> ReturnCodes { get; set; } = new List<ReturnCodeEntry>();
        public bool RunAs32On64 { get; set; }
        public List<string> SecurityScopes { get; set; } = new List<string>();
        public string SourcePath { get; set; } = string.Empty;
        public string SqlSearchInclude { get; set; } = string.Empty;

        public string SqlSearchExclude { get; set; } = string.Empty;
        public string SqlSearchVersionInclude { get; set; } = "%";
        public string Title { get; set; } = string.Empty;
        public List<string> UserCategories { get; } = new List<string>();
        public string Version { get; set; } = string.Empty;

        public enum OSArchitecture
        {
            x86,
            x64,
            Both
        }

        public void CheckRequisites() {
            // The constructor sets both properties non-empty, but their public setters can clear
            // them, which these checks catch before use.
            if (string.IsNullOrEmpty(SqlSearchInclude)) { throw new ArgumentException(Title + " does not have a title filter pattern"); }
            if (string.IsNullOrEmpty(Version)) { throw new ArgumentException("Cannot get the version from " + Title); }
        }

        public bool RequireWindows10Exclusion() {
            // Lowercases each string so the manufacturer prefix, title prefix and title substring
            // match in any case; all three must hold, so the empty default Manufacturer gives
            // false.
            return (Manufacturer.ToLower().StartsWith("adobe") && Title.ToLower().StartsWith("adobe flash player") &&
                    Title.ToLower().Contains("internet explorer"));
        }
    }

    /// <summary>
    /// Flat row for one existing application, with its identifier, vendor, name and version fields
    /// and counts of deployments, dependencies, dependent task sequences and dependent deployment
    /// types.
    /// </summary>
    public class SmsApplicationDTO : Model<SmsApplicationDTO>
    {
        public int CI_ID { get; set; }
        public string Vendor { get; set; }
        public string Name { get; set; }
        public string Version { get; set; }
        public int Deployments { get; set; }
        public int Dependencies { get; set; }
        public int DependentTaskSequences { get; set; }
        public int DependentDeploymentTypes { get; set; }
        public DateTime ReleaseDate { get; set; }
        public string ModelName { get; set; }
    }
}
