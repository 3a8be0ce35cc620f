using System;
using AlroRex.Services.Interfaces;
using TordeNia;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Services
{
    /// <summary>
    /// Removes a deleted configuration from the local product.
    ///
    /// A local-side failure (a throw from the removal itself, or DeleteConfiguration returning
    /// false) is recorded on the result and logged, and does not abort the caller.
    /// </summary>
    internal static class ConfigurationDeletionLocalRemoval
    {
        /// <summary>
        /// Removes the configuration from the product and records the outcome on the result.
        /// </summary>
        internal static void Apply(
            ConfigurationDeletionResult result,
            Product product,
            Guid configId,
            IProductConfigurationService productConfigurationService,
            Action<string> onProgress,
            VelverenLogger logger)
        {
            // Both outcomes land on the result, so the caller reads LocalRemovalSucceeded and
            // LocalRemovalErrorMessage instead of catching anything.
            try
            {
                onProgress?.Invoke("Removing configuration...");
                var deleted = productConfigurationService.DeleteConfiguration(product, configId);
                result.LocalRemovalSucceeded = deleted;
                // A false return is treated as "not found" rather than as an error; the message
                // tells the user it may already be gone, and it is logged only as a warning.
                if (!deleted)
                {
                    result.LocalRemovalErrorMessage = "The configuration was not found on the product - it may have already been removed.";
                    logger?.LogWarning(
                        $"DeleteConfiguration returned false for configuration {configId:D} on product '{product.Name}' ({product.ProductId:D}) - it may have already been removed.");
                }
            }
            catch (Exception ex)
            {
                // Any exception is swallowed after logging, so a failed local removal never aborts
                // the surrounding deletion flow.
                logger?.LogException(
                    $"Error removing local configuration {configId:D} from product '{product.Name}' ({product.ProductId:D})",
                    ex,
                    "");
                result.LocalRemovalSucceeded = false;
                // The raw exception message becomes the user-facing error text.
                result.LocalRemovalErrorMessage = ex.Message;
            }
        }
    }
}
