using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using TordeNia;

namespace AlroRex.Services.Interfaces
{
    /// <summary>
    /// Computes and performs the safety-checked deletion of a product configuration.
    /// Mirrors the SMS application deletion pattern: the caller first
    /// asks <see cref="GetDeletionImpactAsync"/> for a full impact assessment, then
    /// confirms the operator typed the configuration's name (a typed confirmation,
    /// like SMS), then calls <see cref="DeleteConfigurationAsync"/> to act.
    /// </summary>
    public interface IConfigurationDeletionService
    {
        /// <summary>
        /// Gathers every artifact associated with the configuration and classifies it as
        /// <see cref="ConfigurationDeletionClassification.Deletable"/> (provable VELVEREN-owned,
        /// or a standalone user artifact) or
        /// <see cref="ConfigurationDeletionClassification.VisibilityOnly"/> (shared,
        /// version-owned-elsewhere — must NOT be destroyed). The <c>AppFolder</c> is
        /// re-derived from the persisted <c>consoleFolderId</c> when the stored cache is empty.
        /// No SMS writes here.
        /// </summary>
        Task<ConfigurationDeletionImpact> GetDeletionImpactAsync(Guid configId, string configurationName);

        /// <summary>
        /// Removes ONLY the <c>Deletable</c> artifacts and the configuration; every
        /// <c>VisibilityOnly</c> artifact is left untouched. <paramref name="onProgress"/>
        /// receives a short status line per step so the caller can render progress.
        /// </summary>
        Task<ConfigurationDeletionResult> DeleteConfigurationAsync(
            Product product,
            ConfigurationDeletionImpact impact,
            Action<string> onProgress = null);

        /// <summary>
        /// Removes the tracked artifacts of the given kinds from the impact assessment.
        /// <paramref name="onProgress"/> receives a short status line per step.
        /// </summary>
        Task<ConfigurationDeletionResult> DeleteTrackedArtifactsAsync(
            ConfigurationDeletionImpact impact,
            IReadOnlyCollection<ConfigurationDeletionArtifactKind> deletableKinds,
            Action<string> onProgress = null);
    }
}
