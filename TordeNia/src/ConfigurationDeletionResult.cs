using System;
using System.Collections.Generic;
using System.Linq;

namespace TordeNia
{
    /// <summary>
    /// Result of attempting to delete a single cloud configuration artifact.
    /// </summary>
    public class ConfigurationDeletionItemResult
    {
        /// <summary>
        /// Holds the outcome of one artifact deletion; errorMessage is left null when the caller
        /// does not pass one.
        /// </summary>
        public ConfigurationDeletionItemResult(ConfigurationDeletionArtifactKind kind, string identifier, bool success, string errorMessage = null)
        {
            Kind = kind;
            Identifier = identifier;
            Success = success;
            ErrorMessage = errorMessage;
        }

        public ConfigurationDeletionArtifactKind Kind { get; }
        public string Identifier { get; }
        public bool Success { get; }
        public string ErrorMessage { get; }
    }

    /// <summary>
    /// Aggregated outcome of deleting a configuration from cloud services and locally (best-effort).
    /// </summary>
    public class ConfigurationDeletionResult
    {
        public ConfigurationDeletionResult(Guid configId)
        {
            ConfigId = configId;
            ItemResults = new List<ConfigurationDeletionItemResult>();
        }

        public Guid ConfigId { get; }
        public List<ConfigurationDeletionItemResult> ItemResults { get; }

        /// <summary>
        /// Whether the local configuration was removed.
        /// </summary>
        public bool LocalRemovalSucceeded { get; set; }

        public string LocalRemovalErrorMessage { get; set; }

        /// <summary>
        /// On an empty ItemResults list this is true, because All over no elements returns true.
        /// </summary>
        public bool AllItemsSucceeded => ItemResults.All(r => r.Success);

        /// <summary>
        /// Always the negation of AllItemsSucceeded, so an empty list reports no partial failure.
        /// Local removal is tracked separately and is not counted here.
        /// </summary>
        public bool HasPartialFailure => ItemResults.Any(r => !r.Success);
    }
}
