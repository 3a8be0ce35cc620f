/*
 * Links a content directory, an application or both to a resolve reason and a suggested
 * remediation. The Can flags derive from SuggestedAction: DeleteAppAndContent sets both
 * CanDeleteApp and CanDeleteContent, while MoveContent sets only CanMove.
 */
using System;
using evlaDex.Shared.Models;

namespace TordeNia.ConfigMgr {
    public class DuplicatesEntry : Model<DuplicatesEntry> {
        public Guid Id { get; } = Guid.NewGuid();
        /// <summary>
        /// The ID fields are set apart from Directory and App; HasDirectory and HasApp check only
        /// the objects.
        /// </summary>
        public Guid? DirectoryId { get; set; }
        public Guid? AppId { get; set; }
        public DirectoryContentInfo Directory { get; set; }
        public ConfigMgrAppInfo App { get; set; }
        public ResolveReason Reason { get; set; }
        public RemediationAction SuggestedAction { get; set; }
        public bool HasDirectory => Directory != null;
        public bool HasApp => App != null;
        public bool CanMove => SuggestedAction == RemediationAction.MoveContent;
        public bool CanDeleteApp => SuggestedAction == RemediationAction.DeleteApp || SuggestedAction == RemediationAction.DeleteAppAndContent;
        public bool CanDeleteContent => SuggestedAction == RemediationAction.DeleteContent || SuggestedAction == RemediationAction.DeleteAppAndContent;
        public string Notes { get; set; }
    }
}
