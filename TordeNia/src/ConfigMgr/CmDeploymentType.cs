/*
 * Models a deployment type and its installer. CMDeploymentType groups the title, languages,
 * requirements, dependency groups, superseded deployment types and an Installer. The Installer
 * holds the command lines, content references, detection settings, exit codes and execution
 * options. NonMigratableReason starts as an empty dictionary, so callers can add reasons keyed by
 * error type without a null check.
 */
#nullable enable
using System.Collections.Generic;

namespace TordeNia.ConfigMgr {
    public class CMDeploymentType {
        public int CI_ID { get; set; }
        public List<CMDependencyGroup>? DependencyGroups { get; set; }
        public List<CMSupersedenceInfo>? Supersedes { get; set; }
        public string? Description { get; set; }
        public CMAppObjectId? Id { get; set; }
        public Installer? Installer { get; set; }
        public IList<string>? Languages { get; set; }
        public List<CMRequirement>? Requirements { get; set; }
        public string? Title { get; set; }
        public string? Icon { get; set; }
        public bool? IsMigratable { get; set; }
        /// <summary>
        /// Keyed by error type, so each type holds at most one reason, and assigning an existing
        /// key replaces its text.
        /// </summary>
        public Dictionary<ApplicationExternalErrorType, string> NonMigratableReason { get; set; } = new Dictionary<ApplicationExternalErrorType, string>();
    }

    public class Installer {
        public IList<CMContent>? Contents { get; set; }
        /// <summary>
        /// Not marked nullable and given no initializer, so it is null until set, even though this
        /// file enables nullable annotations.
        /// </summary>
        public IDictionary<string, int> FilesCountPerContent { get; set; }
        public CMDetectionMethod DetectionMethod { get; set; }
        public CMScript? DetectionScript { get; set; }
        public CMEnhancedDetectionMethod? EnhancedDetectionMethod { get; set; }
        /// <summary>
        /// ExecuteTime and MaxExecuteTime are plain ints with no unit stated here, and both default
        /// to zero.
        /// </summary>
        public int ExecuteTime { get; set; }
        public CMExecutionContext ExecutionContext { get; set; }
        public IList<CMExitCode>? ExitCodes { get; set; }
        public string? InstallCommandLine { get; set; }
        public CMContentRef? InstallContent { get; set; }
        public string? InstallFolder { get; set; }
        public IList<CMProcessInformation>? InstallProcessDetection { get; set; }
        public int MaxExecuteTime { get; set; }
        public CMPostExecutionBehavior PostInstallBehavior { get; set; }
        public string? ProductCode { get; set; }
        public string? ProductVersion { get; set; }
        public bool? RedirectCommandLine { get; set; }
        public string? RepairCommandLine { get; set; }
        public bool? RequiresLogon { get; set; }
        public bool RequiresUserInteraction { get; set; }
        public string? SourceUpdateProductCode { get; set; }
        public CMInstallerTechnology Technology { get; set; }
        public string? UninstallCommandLine { get; set; }
        public CMContentRef? UninstallContent { get; set; }
        public string? UninstallFolder { get; set; }
        public CMUninstallContentSetting UninstallSetting { get; set; }
        public CMUserInteractionMode UserInteractionMode { get; set; }
    }
}
