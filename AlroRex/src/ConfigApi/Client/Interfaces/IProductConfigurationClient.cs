namespace AlroRex.ConfigApi.Client.Interfaces;

using TordeNia;
using System;
using System.Threading.Tasks;

/// <summary>
/// Client interface for product configuration-specific operations.
/// </summary>
public interface IProductConfigurationClient
{
    /// <summary>
    /// Gets the deletion impact for a product configuration by counting applications
    /// that will be deleted or purged when the configuration is removed.
    /// </summary>
    /// <param name="configId">The ID of the product configuration to analyze</param>
    /// <param name="configurationName">The name of the configuration (used for desired state cleanup)</param>
    /// <returns>ConfigurationDeletionImpact object containing impact analysis</returns>
    Task<ConfigurationDeletionImpact> GetDeletionImpact(Guid configId, string configurationName);

    /// <summary>
    /// Deletes tracked artifacts for a product configuration.
    /// This is a "best effort" cleanup that removes Intune objects tracked in the artifact database,
    /// but does not guarantee complete removal (e.g., shared app dependencies, falsely tracked objects).
    /// </summary>
    /// <param name="impact">The deletion impact containing artifacts to clean up</param>
    /// <returns>Result containing counts of attempted and failed deletions</returns>
    Task<ConfigurationDeletionResult> DeleteTrackedArtifacts(ConfigurationDeletionImpact impact);
}
