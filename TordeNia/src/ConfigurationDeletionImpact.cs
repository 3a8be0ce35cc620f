using System;
using System.Collections.Generic;

namespace TordeNia
{
    /// <summary>
    /// Canonical set of artifact kinds.
    /// </summary>
    public static class ConfigurationDeletionArtifactKinds
    {
        /// <summary>
        /// Any new artifact kind has to be added here and to Platform, or it will be left out of
        /// this set and shown only under its enum name.
        /// </summary>
        public static readonly IReadOnlyCollection<ConfigurationDeletionArtifactKind> All = new[] { ConfigurationDeletionArtifactKind.WsusUpdate, ConfigurationDeletionArtifactKind.ConfigMgrApplication, ConfigurationDeletionArtifactKind.IntuneApplication };
    }

    /// <summary>
    /// A single published artifact (WSUS update / ConfigMgr application / Intune application) that would be affected if its configuration were deleted.
    /// </summary>
    public class ConfigurationDeletionImpactItem
    {
        public ConfigurationDeletionImpactItem(ConfigurationDeletionArtifactKind kind, string displayLabel, string identifier, Guid? tenantId = null, string name = null, DateTime? createdUtc = null)
        {
            Kind = kind;
            DisplayLabel = displayLabel;
            Identifier = identifier;
            TenantId = tenantId;
            // Every row starts selected, so the admin opts rows out of the deletion.
            IsSelected = true;
            // A blank or whitespace name falls back to the display label, so Name is never blank
            // unless the label is.
            Name = string.IsNullOrWhiteSpace(name) ? displayLabel : name;
            CreatedUtc = createdUtc;
        }

        public ConfigurationDeletionArtifactKind Kind { get; }

        /// <summary>
        /// Display string shown read-only in the delete-with-impact dialog.
        /// </summary>
        public string DisplayLabel { get; }

        /// <summary>
        /// Identifier of the published artifact.
        /// </summary>
        public string Identifier { get; }

        public Guid? TenantId { get; }

        /// <summary>
        /// Human-friendly platform label for the dialog's Platform column.
        /// </summary>
        public string Platform
        {
            get
            {
                switch (Kind)
                {
                    case ConfigurationDeletionArtifactKind.WsusUpdate:
                        return "WSUS";
                    case ConfigurationDeletionArtifactKind.ConfigMgrApplication:
                        return "ConfigMgr";
                    case ConfigurationDeletionArtifactKind.IntuneApplication:
                        return "Intune";
                    default:
                        // Kinds without a mapping show their enum name, so the column is never
                        // empty.
                        return Kind.ToString();
                }
            }
        }

        /// <summary>
        /// Name of the artifact; falls back to the display label when none is given.
        /// </summary>
        public string Name { get; }

        /// <summary>
        /// UTC creation timestamp of the published artifact.
        /// </summary>
        public DateTime? CreatedUtc { get; }

        /// <summary>
        /// Per-row selection - all rows are selected by default at construction time so the admin opts items out rather than opting them in.
        /// </summary>
        public bool IsSelected { get; set; }
    }

    /// <summary>
    /// Pre-delete impact summary for a configuration id, listing the published artifacts that belong to it.
    /// </summary>
    public class ConfigurationDeletionImpact
    {
        public ConfigurationDeletionImpact(Guid configId, string configurationName)
        {
            ConfigId = configId;
            ConfigurationName = configurationName;
            Items = new List<ConfigurationDeletionImpactItem>();
        }

        public Guid ConfigId { get; }

        public string ConfigurationName { get; }

        public List<ConfigurationDeletionImpactItem> Items { get; }

        /// <summary>
        /// True if at least one published artifact exists for this configuration id.
        /// </summary>
        public bool HasAnyPublishedArtifacts => Items.Count > 0;
    }
}
