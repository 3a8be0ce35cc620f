/*
 * Holds the per-app overrides applied when an app is packaged and published: extra arguments and
 * files, pre- and post-commands, runtime limits, install behaviour, Intune assignments and
 * categories, and ConfigMgr categories, folder, retention and distribution settings.
 * HasCustomOptions reports whether any field departs from its initial value, Equals compares two
 * instances field by field, and Clone produces a copy whose lists and nested objects are separate
 * from the source. The initial values set on the properties are repeated as constants inside
 * HasCustomOptions, so changing one default means changing both places. The IntuneNamingConvention
 * setter keeps InheritIntuneNamingConvention in step with the convention text.
 */
using System;
using System.Linq;
using static PelbeFen.Enums;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System.Collections.Generic;
using InstallationBehavior = evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior;

namespace TordeNia
{
    /// <summary>
    /// The base type declares Clone, which this class overrides to copy its collections separately.
    /// </summary>
    public class RightClickOptions : Model<RightClickOptions>, IEquatable<RightClickOptions>
    {
        public string AdditionalArg { get; set; } = string.Empty;
        public string CommandLineOverride { get; set; } = string.Empty;
        public List<string> AdditionalFiles { get; set; } = new();
        public List<string> AdditionalFolders { get; set; } = new();
        public bool AbortOnPreScriptFail { get; set; }
        public bool AbortOnPreScriptFailUninstall { get; set; }
        public bool EnableInstallBehavior { get; set; }
        /// <summary>
        /// Null means retention was never chosen; HasCustomOptions treats any non-null value,
        /// including false, as a custom setting.
        /// </summary>
        public bool? EnableSccmAppRetention { get; set; }
        /// <summary>
        /// HasCustomOptions looks only at its Policy value, while Equals compares the whole object
        /// with == and Clone replaces it with its own copy.
        /// </summary>
        public BlockingProcessManagementPolicy BlockingProcessManagementPolicy { get; set; } = new();
        public string CabTransformFile { get; set; } = string.Empty;
        public string CustomizedKillProcessList { get; set; } = string.Empty;
        public string CustomizedSkipProcessList { get; set; } = string.Empty;
        public string CustomName { get; set; } = string.Empty;
        public bool EnforceIntuneAssignments { get; set; }
        /// <summary>
        /// The initial 5 here and 120 for MaxRuntime are the same constants HasCustomOptions
        /// checks, so a value equal to them counts as not customised.
        /// </summary>
        public int EstimatedRuntime { get; set; } = 5;
        public bool ExcludedFromAutoEnroll { get; set; }
        /// <summary>
        /// HasCustomOptions looks only at the entry count; Equals compares Items in order through
        /// CompareAssignments.
        /// </summary>
        public MobileAppAssignmentCollection IntuneAssignments { get; set; } = new();
        public List<string> IntuneCategoryIDs { get; set; } = new();
        public List<string> IntuneAppEspIDs { get; set; } = new();

        private string _intuneNamingConvention = string.Empty;
        public string IntuneNamingConvention
        {
            get => _intuneNamingConvention;
            set
            {
                // Null is stored as empty, so the getter never returns null and the comparison
                // below treats null and empty as the same value.
                var newValue = value ?? string.Empty;
                // The inherit flag is touched only on a real change: assigning the same text again
                // leaves InheritIntuneNamingConvention as it is, even if it was set directly
                // meanwhile, while going from "X" to null stores empty and sets it back to true.
                if (!string.Equals(_intuneNamingConvention, newValue, System.StringComparison.Ordinal))
                {
                    // Any change away from empty flips the override on; clearing back to empty releases it.
                    InheritIntuneNamingConvention = newValue.Length == 0;
                }

                _intuneNamingConvention = newValue;
            }
        }

        /// <summary>
        /// Starts true to match the empty initial convention, and can also be set directly, apart
        /// from the setter above.
        /// </summary>
        public bool InheritIntuneNamingConvention { get; set; } = true;
        public Guid? VendorId { get; set; }
        public bool IsDeleteShortCutEnabled { get; set; }
        /// <summary>
        /// Null means no choice was made; HasCustomOptions checks this field for null, not for its
        /// boolean value.
        /// </summary>
        private bool? _disableSelfUpdaterOverride = null;
        public bool? DisableSelfUpdaterOverride
        {
            get => _disableSelfUpdaterOverride;
            set => _disableSelfUpdaterOverride = value;
        }
        /// <summary>
        /// Reads null as false, but any assignment here, even false, stores a non-null value, after
        /// which HasCustomOptions returns true and Equals sees a difference from an untouched
        /// instance.
        /// </summary>
        public bool IsDisableSelfUpdaterEnabled
        {
            get => _disableSelfUpdaterOverride.GetValueOrDefault(false);
            set => _disableSelfUpdaterOverride = value;
        }
        public bool IsFeatured { get; set; }
        public LoggingOptions LoggingOptions { get; set; } = new();
        public int MaxRuntime { get; set; } = 120;
        public bool MetaData { get; set; }
        public string PreCommand { get; set; } = string.Empty;
        public string PreCommandArgument { get; set; } = string.Empty;
        public bool IsResolvedSnapshot { get; set; }
        public string PreCommandUninstall { get; set; } = string.Empty;
        public string PreCommandArgumentUninstall { get; set; } = string.Empty;
        public OSRequirement OSRequirement { get; set; }
        public PublishingOptions PublishingOptionsOverride { get; set; }
        public ConfigMgrDistributionOverride DistributionOverride { get; set; }
        /// <summary>
        /// These inherit flags start true; HasCustomOptions treats a false inherit flag as custom
        /// even when the matching value is still its default.
        /// </summary>
        public bool InheritInstallationBehavior { get; set; } = true;
        public bool InheritLogonRequirement { get; set; } = true;
        public bool InheritProgramVisibility { get; set; } = true;
        public bool InheritUserInteraction { get; set; } = true;
        public bool InheritMaxRuntime { get; set; } = true;
        public bool InheritEstimatedRuntime { get; set; } = true;
        public bool InheritRestartBehavior { get; set; } = true;
        public string PostCommand { get; set; } = string.Empty;
        public string PostCommandArgument { get; set; } = string.Empty;
        public string PostCommandUninstall { get; set; } = string.Empty;
        public string PostCommandArgumentUninstall { get; set; } = string.Empty;
        public List<string> IntuneAppRoleScopeTagIds { get; set; } = new();
        public List<string> SccmAdminCategories { get; set; } = new();
        public string SccmFolder { get; set; } = string.Empty;
        public List<string> SccmRoleScopeTagIDs { get; set; } = new();
        public bool SccmEnforceRoleScopeTags { get; set; }
        public List<string> SccmUserCategories { get; set; } = new();
        public string TransformFile { get; set; } = string.Empty;
        public bool RunPreScriptBeforeSkipOrKill { get; set; }
        public bool RunPreScriptBeforeSkipOrKillUninstall { get; set; }
        public InstallationBehavior AppInstallBehavior { get; set; } = InstallationBehavior.System;
        public LogonRequirement ConfigMgrAppLogonRequirement { get; set; } = LogonRequirement.LoggedOnOrOff;
        public RestartBehavior ConfigMgrAppRestartBehavior { get; set; } = RestartBehavior.BasedOnExitCode;
        public ProgramVisibility ConfigMgrAppProgramVisibility { get; set; } = ProgramVisibility.Normal;
        public bool ConfigMgrAllowUserInteraction { get; set; }

        public UpdateMode SccmAppUpdateMode { get; set; } = UpdateMode.Update;
        /// <summary>
        /// These nullable retention and delay values follow the same rule as
        /// EnableSccmAppRetention: null is unset and any value counts as custom.
        /// </summary>
        public int? SccmAppRetentionRange { get; set; }
        public bool? SccmAppRetentionRemoveAdminCategories { get; set; }
        public bool? SccmAppRetentionDeleteDeployments { get; set; }
        public int? SccmAppUpgradeDelay { get; set; }
        public List<ReturnCodeEntry> ReturnCodes { get; set; } = new();

        /// <summary>
        /// Checks in three groups and returns true at the first field that differs from its initial
        /// value: empty strings and lists, false flags, true inherit flags, the default enum
        /// members, 5 and 120 for the runtimes, and null for the optional and override objects.
        /// Intune role scope tags are the exception: a list holding only "0" entries counts as
        /// default, so ["0"] gives false while ["0","7"] gives true.
        /// </summary>
        public bool HasCustomOptions()
        {
            if (AdditionalArg.Length != 0 || CommandLineOverride.Length != 0 || AdditionalFiles.Count != 0 || AdditionalFolders.Count != 0 || CabTransformFile.Length != 0 || CustomName.Length != 0 || EnableInstallBehavior || LoggingOptions.EnableLogging || EstimatedRuntime != 5 || !InheritEstimatedRuntime || MaxRuntime != 120 || !InheritMaxRuntime || ConfigMgrAllowUserInteraction || !InheritUserInteraction || AppInstallBehavior != InstallationBehavior.System || !InheritInstallationBehavior || ConfigMgrAppLogonRequirement != LogonRequirement.LoggedOnOrOff || !InheritLogonRequirement || ConfigMgrAppProgramVisibility != ProgramVisibility.Normal || !InheritProgramVisibility || ConfigMgrAppRestartBehavior != RestartBehavior.BasedOnExitCode || !InheritRestartBehavior || ExcludedFromAutoEnroll || IntuneAssignments.Items.Count != 0 || IntuneCategoryIDs.Count != 0 || IntuneAppEspIDs.Count != 0 || IntuneAppRoleScopeTagIds.Any(t => t != "0"))
            {
                return true;
            }
            // A naming convention counts as an override only while it is not inherited and not empty.
            if (!InheritIntuneNamingConvention && !string.IsNullOrEmpty(IntuneNamingConvention))
            {
                return true;
            }
            // The ConfigMgr role scope tag list has no default entry: any item at all, including
            // "0", counts as custom, unlike the Intune list above.
            if (EnforceIntuneAssignments || SccmAdminCategories.Count != 0 || SccmUserCategories.Count != 0 || SccmRoleScopeTagIDs.Any() || SccmEnforceRoleScopeTags || DisableSelfUpdaterOverride != null || IsFeatured || IsDeleteShortCutEnabled || BlockingProcessManagementPolicy.Policy != 0 || MetaData || PreCommand.Length != 0 || PreCommandArgument.Length != 0 || AbortOnPreScriptFail || PostCommand.Length != 0 || PostCommandArgument.Length != 0 || RunPreScriptBeforeSkipOrKill || SccmFolder.Length != 0 || TransformFile.Length != 0 || SccmAppUpdateMode != UpdateMode.Update || EnableSccmAppRetention != null || SccmAppRetentionRange != null || SccmAppRetentionRemoveAdminCategories != null || SccmAppRetentionDeleteDeployments != null || SccmAppUpgradeDelay != null)
            {
                return true;
            }
            // Override objects count as custom merely by existing, whatever their contents.
            return DistributionOverride != null || PublishingOptionsOverride != null;
        }

        /// <summary>
        /// Order-sensitive comparison using each assignment's Equals; the same assignments in a
        /// different order compare unequal, and two empty lists compare equal.
        /// </summary>
        private bool CompareAssignments(List<MobileAppAssignment> other, List<MobileAppAssignment> @this)
        {
            if (other.Count != @this.Count)
            {
                return false;
            }

            if (other.Count == 0)
            {
                return true;
            }

            int lastIndex = other.Count - 1;
            for (int index = 0; index <= lastIndex; index++)
            {
                if (!other[index].Equals(@this[index]))
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Compares position by position ignoring case under the current culture: ["A","b"] matches
        /// ["a","B"], but ["a","b"] does not match ["b","a"], and lists of different length fail at
        /// the count check.
        /// </summary>
        private bool CompareStringList(List<string> other, List<string> @this)
        {
            if (other.Count != @this.Count)
            {
                return false;
            }

            if (other.Count == 0)
            {
                return true;
            }

            int lastIndex = other.Count - 1;
            for (int index = 0; index <= lastIndex; index++)
            {
                if (string.Compare(other[index], @this[index], ignoreCase: true) != 0)
                {
                    return false;
                }
            }

            return true;
        }

        /// <summary>
        /// Returns false for null, then requires every listed field to match before comparing the
        /// naming convention last. Properties not named in the condition, such as VendorId or
        /// OSRequirement, do not affect the result, so a new property changes equality only once it
        /// is added here.
        /// </summary>
        public bool Equals(RightClickOptions other)
        {
            if (other is null)
            {
                return false;
            }

            // All list comparisons run up front, before the long condition, so each one runs even
            // when a scalar field already differs.
            var compareAdditionalFiles = CompareStringList(other.AdditionalFiles, AdditionalFiles);
            var compareAdditionalFolders = CompareStringList(other.AdditionalFolders, AdditionalFolders);
            var compareIntuneAssignments = CompareAssignments(other.IntuneAssignments.Items, IntuneAssignments.Items);
            var compareIntuneCategoryIDs = CompareStringList(other.IntuneCategoryIDs, IntuneCategoryIDs);
            var compareIntuneAppEspIDs = CompareStringList(other.IntuneAppEspIDs, IntuneAppEspIDs);
            var compareIntuneTagIDs = CompareStringList(other.IntuneAppRoleScopeTagIds, IntuneAppRoleScopeTagIds);
            var compareSccmAdminCategories = CompareStringList(other.SccmAdminCategories, SccmAdminCategories);
            var compareSccmUserCategories = CompareStringList(other.SccmUserCategories, SccmUserCategories);
            var compareSccmTagIDs = CompareStringList(other.SccmRoleScopeTagIDs, SccmRoleScopeTagIDs);
            // Strings are coalesced so null equals empty, and they compare case-sensitively,
            // unlike the case-insensitive lists; return codes are sorted by Code on both sides
            // first, so lists holding the same entries in a different order still match.
            if (other.AbortOnPreScriptFail == AbortOnPreScriptFail && (other.AdditionalArg ?? "") == (AdditionalArg ?? "") && (other.CommandLineOverride ?? "") == (CommandLineOverride ?? "") && (other.CabTransformFile ?? "") == (CabTransformFile ?? "") && (other.CustomName ?? "") == (CustomName ?? "") && other.EnableInstallBehavior == EnableInstallBehavior && other.EstimatedRuntime == EstimatedRuntime && other.ExcludedFromAutoEnroll == ExcludedFromAutoEnroll && other.LoggingOptions.Equals(LoggingOptions) && other.IsDeleteShortCutEnabled == IsDeleteShortCutEnabled && other.DisableSelfUpdaterOverride.Equals(DisableSelfUpdaterOverride) && other.IsFeatured == IsFeatured && other.BlockingProcessManagementPolicy == BlockingProcessManagementPolicy && other.MaxRuntime == MaxRuntime && other.MetaData == MetaData && (other.PostCommand ?? "") == (PostCommand ?? "") && (other.PostCommandArgument ?? "") == (PostCommandArgument ?? "") && (other.PreCommand ?? "") == (PreCommand ?? "") && (other.PreCommandArgument ?? "") == (PreCommandArgument ?? "") && other.RunPreScriptBeforeSkipOrKill == RunPreScriptBeforeSkipOrKill && (other.SccmFolder ?? "") == (SccmFolder ?? "") && other.ReturnCodes.OrderBy(rce => rce.Code).SequenceEqual(ReturnCodes.OrderBy(rce => rce.Code)) && (other.TransformFile ?? "") == (TransformFile ?? "") && other.ConfigMgrAllowUserInteraction == ConfigMgrAllowUserInteraction && other.AppInstallBehavior == AppInstallBehavior && other.ConfigMgrAppLogonRequirement == ConfigMgrAppLogonRequirement && other.ConfigMgrAppProgramVisibility == ConfigMgrAppProgramVisibility && other.ConfigMgrAppRestartBehavior == ConfigMgrAppRestartBehavior && other.InheritInstallationBehavior == InheritInstallationBehavior && other.InheritLogonRequirement == InheritLogonRequirement && other.InheritProgramVisibility == InheritProgramVisibility && other.InheritUserInteraction == InheritUserInteraction && other.InheritMaxRuntime == InheritMaxRuntime && other.InheritEstimatedRuntime == InheritEstimatedRuntime && other.InheritRestartBehavior == InheritRestartBehavior && other.SccmAppUpdateMode == SccmAppUpdateMode && other.SccmEnforceRoleScopeTags == SccmEnforceRoleScopeTags && other.EnableSccmAppRetention.Equals(EnableSccmAppRetention) && other.SccmAppRetentionRange.Equals(SccmAppRetentionRange) && other.SccmAppRetentionRemoveAdminCategories.Equals(SccmAppRetentionRemoveAdminCategories) && other.SccmAppRetentionDeleteDeployments.Equals(SccmAppRetentionDeleteDeployments) && other.SccmAppUpgradeDelay.Equals(SccmAppUpgradeDelay) && other.EnforceIntuneAssignments == EnforceIntuneAssignments && other.InheritIntuneNamingConvention == InheritIntuneNamingConvention && other.CustomizedKillProcessList.Equals(CustomizedKillProcessList) && other.CustomizedSkipProcessList.Equals(CustomizedSkipProcessList) && other.PublishingOptionsOverride == PublishingOptionsOverride && other.DistributionOverride == DistributionOverride && compareAdditionalFiles && compareAdditionalFolders && compareIntuneAssignments && compareIntuneCategoryIDs && compareIntuneTagIDs && compareIntuneAppEspIDs && compareSccmAdminCategories && compareSccmUserCategories && compareSccmTagIDs)
            {
                return (other.IntuneNamingConvention ?? "") == (IntuneNamingConvention ?? "");
            }

            return false;
        }

        /// <summary>
        /// Anything that is not a RightClickOptions, including null, is unequal; otherwise the
        /// typed Equals decides.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj is RightClickOptions)
            {
                return Equals((RightClickOptions)obj);
            }

            return false;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        /// <summary>
        /// MemberwiseClone copies scalars, strings and nullable values; each list and nested object
        /// is then replaced with a copy, so edits to the clone's collections do not reach the
        /// source. Null overrides stay null, each return code entry is cloned on its own, and
        /// OSRequirement keeps whatever the memberwise copy gave it. A new reference-type property
        /// must be added here to be copied separately.
        /// </summary>
        public override RightClickOptions Clone()
        {
            var clone = (RightClickOptions)MemberwiseClone();
            clone.AdditionalFiles = new List<string>(AdditionalFiles);
            clone.AdditionalFolders = new List<string>(AdditionalFolders);
            clone.IntuneAssignments = IntuneAssignments.Clone();
            clone.IntuneCategoryIDs = new List<string>(IntuneCategoryIDs);
            clone.IntuneAppEspIDs = new List<string>(IntuneAppEspIDs);
            clone.IntuneAppRoleScopeTagIds = new List<string>(IntuneAppRoleScopeTagIds);
            clone.LoggingOptions = LoggingOptions.Clone();
            clone.SccmAdminCategories = new List<string>(SccmAdminCategories);
            clone.SccmUserCategories = new List<string>(SccmUserCategories);
            clone.SccmRoleScopeTagIDs = new List<string>(SccmRoleScopeTagIDs);
            clone.BlockingProcessManagementPolicy = BlockingProcessManagementPolicy.Clone();
            clone.PublishingOptionsOverride = PublishingOptionsOverride?.Clone();
            clone.DistributionOverride = DistributionOverride?.Clone();
            clone.ReturnCodes = ReturnCodes.Select(rc => rc.Clone()).ToList();
            return clone;
        }
    }
}
