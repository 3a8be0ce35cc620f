using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;

namespace AlroRex.Services
{
    /// <summary>
    /// Core implementation of <see cref="IConfigurationDeletionService"/>. It deletes a configuration's published
    /// artifacts through the Config API, then removes the configuration from the product.
    /// </summary>
    public class ApiConfigurationDeletionService : IConfigurationDeletionService
    {
        private readonly IProductConfigurationClient _client;
        private readonly IProductConfigurationService _productConfigurationService;
        private readonly VelverenLogger _logger;

        /// <summary>
        /// The client and the configuration service are required. The logger factory is optional,
        /// and every log call is null-conditional.
        /// </summary>
        public ApiConfigurationDeletionService(IProductConfigurationClient client, IProductConfigurationService productConfigurationService, ILoggerFactory loggerFactory)
        {
            _client = client ?? throw new ArgumentNullException(nameof(client));
            _productConfigurationService = productConfigurationService ?? throw new ArgumentNullException(nameof(productConfigurationService));
            _logger = loggerFactory?.CreateInstance(nameof(ApiConfigurationDeletionService));
        }

        /// <summary>
        /// Asks the Config API for the published artifacts belonging to the supplied configuration, without
        /// deleting anything. When the API returns nothing, an empty impact is returned; failures are logged
        /// and rethrown.
        /// </summary>
        public async Task<ConfigurationDeletionImpact> GetDeletionImpactAsync(Guid configId, string configurationName)
        {
            try
            {
                var impact = await _client.GetDeletionImpact(configId, configurationName).ConfigureAwait(false);
                // A null response from the API is treated as nothing to delete. The caller always
                // gets a non-null impact that carries the same id and name.
                return impact ?? new ConfigurationDeletionImpact(configId, configurationName);
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while getting the deletion impact for configuration {configId:D} from the Config API", ex);
                throw;
            }
        }

        /// <summary>
        /// Deletes the tracked artifacts of the supplied impact through the Config API, then removes the local
        /// configuration.
        /// </summary>
        public async Task<ConfigurationDeletionResult> DeleteConfigurationAsync(Product product, ConfigurationDeletionImpact impact, Action<string> onProgress = null)
        {
            if (product == null)
                throw new ArgumentNullException(nameof(product));
            if (impact == null)
                throw new ArgumentNullException(nameof(impact));

            // Artifacts are deleted remotely before the local entry is removed. This way a remote
            // failure is recorded in the result before local removal is decided.
            var result = await DeleteTrackedArtifactsAsync(impact, ConfigurationDeletionArtifactKinds.All, onProgress).ConfigureAwait(false);

            ConfigurationDeletionLocalRemoval.Apply(result, product, impact.ConfigId, _productConfigurationService, onProgress, _logger);

            return result;
        }

        /// <summary>
        /// Deletes the impact's tracked items through the Config API. When the call fails or returns nothing,
        /// every selected item is reported as not deleted.
        /// </summary>
        public async Task<ConfigurationDeletionResult> DeleteTrackedArtifactsAsync(ConfigurationDeletionImpact impact, IReadOnlyCollection<ConfigurationDeletionArtifactKind> deletableKinds, Action<string> onProgress = null)
        {
            if (impact == null)
                throw new ArgumentNullException(nameof(impact));
            if (deletableKinds == null)
                throw new ArgumentNullException(nameof(deletableKinds));

            // Failures are not rethrown here, unlike in GetDeletionImpactAsync. Instead they
            // become a result in which every selected item failed, with the exception message
            // attached.
            try
            {
                onProgress?.Invoke("Deleting published artifacts...");

                // Only the items of the given kinds are sent. A selected item of another kind is
                // kept and reported as not deleted, as the local service reports it.
                var sent = new ConfigurationDeletionImpact(impact.ConfigId, impact.ConfigurationName);
                sent.Items.AddRange(impact.Items.Where(i => deletableKinds.Contains(i.Kind)));
                var result = await _client.DeleteTrackedArtifacts(sent).ConfigureAwait(false) ?? BuildUnreachableResult(sent, "The service returned no result.");

                foreach (var item in impact.Items.Where(i => i.IsSelected && !deletableKinds.Contains(i.Kind)))
                    result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, false, "Not authorized to delete " + item.Platform + " artifacts."));

                return result;
            }
            catch (Exception ex)
            {
                _logger?.LogException($"while deleting the tracked artifacts for configuration {impact.ConfigId:D} through the Config API", ex);
                return BuildUnreachableResult(impact, ex.Message);
            }
        }

        private static ConfigurationDeletionResult BuildUnreachableResult(ConfigurationDeletionImpact impact, string errorMessage)
        {
            var result = new ConfigurationDeletionResult(impact.ConfigId);

            // Only the items the user selected are reported. Unselected items get no result entry
            // at all.
            foreach (var item in impact.Items.Where(i => i.IsSelected))
                result.ItemResults.Add(new ConfigurationDeletionItemResult(item.Kind, item.Identifier, false, errorMessage));

            return result;
        }
    }
}
