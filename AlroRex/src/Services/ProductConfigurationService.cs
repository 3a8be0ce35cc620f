using System;
using System.Collections.Generic;
using System.Linq;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using velveren.Logger;
using velveren.Logger.Extensions;
using TordeNia;

namespace AlroRex.Services
{
    /// <summary>
    /// Core implementation of <see cref="IProductConfigurationService"/>. Creates, duplicates, enables and deletes
    /// the additional <see cref="ProductConfiguration"/> instances held by a product.
    /// </summary>
    public class ProductConfigurationService : IProductConfigurationService
    {
        private readonly VelverenLogger _logger;
        public ProductConfigurationService(ILoggerFactory loggerFactory = null)
        {
            _logger = loggerFactory?.CreateInstance(nameof(ProductConfigurationService));
        }

        /// <summary>
        /// Adds a new configuration to the product. The name is required, and it is compared
        /// trimmed and case-insensitively against the existing configuration names. The name also
        /// becomes the Custom Name and the Intune Naming Convention, so a new configuration starts
        /// with its own values and does not inherit them.
        /// </summary>
        public ProductConfiguration CreateConfiguration(Product product, string name)
        {
            if (product == null)
                throw new ArgumentNullException(nameof(product));
            if (string.IsNullOrWhiteSpace(name))
                throw new ArgumentException("Configuration name is required.", nameof(name));
            if (IsNameTaken(product, name))
                throw new ArgumentException($"A configuration named '{name}' already exists for this product.", nameof(name));

            var configuration = new ProductConfiguration(name);

            configuration.RightClickOptions.CustomName = name;
            configuration.RightClickOptions.IntuneNamingConvention = name;
            configuration.RightClickOptions.InheritIntuneNamingConvention = false;
            configuration.RightClickOptions.ExcludedFromAutoEnroll = false;
            
            configuration.DisplayInfoCollection = CopyDisplayInfo(product);

            // The list is created on first use. A product that has no additional configurations
            // can therefore hold a null list until something is added.
            product.AdditionalConfigurations ??= new List<ProductConfiguration>();
            product.AdditionalConfigurations.Add(configuration);

            _logger?.LogDebug($"Created configuration '{name}' ({configuration.ConfigId:D}) for product '{product.Name}' ({product.ProductId:D}). configuration.Name='{configuration.Name}' RightClickOptions.CustomName='{configuration.RightClickOptions.CustomName}' AdditionalConfigurations.Count={product.AdditionalConfigurations.Count}");

            return configuration;
        }

        public ProductConfiguration DuplicateConfiguration(Product product, ProductConfiguration source, string name)
        {
            if (source == null)
                throw new ArgumentNullException(nameof(source));

            // The source's options, display information and name are passed on. The source stays in the
            // collision check, so the duplicate does not keep the source's own values.
            return DuplicateConfiguration(product, source.RightClickOptions, name,
                source.DisplayInfoCollection?.Count > 0 ? source.DisplayInfoCollection : null,
                source.Name, null);
        }

        public ProductConfiguration DuplicateConfiguration(Product product, RightClickOptions source, string name)
        {
            // Options-only callers supply no source name or id.
            return DuplicateConfiguration(product, source, name, null, null, null);
        }

        /// <summary>
        /// Duplicates the supplied options into a brand new configuration. When <paramref name="sourceDisplayInfo"/>
        /// is supplied, the duplicate carries a copy of those display rows rather than falling back to
        /// <see cref="CopyDisplayInfo"/>.
        ///
        /// The copied Custom Name is replaced by the target name when it is empty, equals
        /// <paramref name="sourceConfigurationName"/>, or collides with the product's own options or another
        /// configuration. The copied Intune Naming Convention is replaced when it is inherited or collides.
        /// <paramref name="excludeConfigId"/>, when supplied, names a <see cref="ProductConfiguration.ConfigId"/>
        /// that is left out of the collision check.
        /// </summary>
        private ProductConfiguration DuplicateConfiguration(
            Product product,
            RightClickOptions source,
            string name,
            IList<DisplayInfo> sourceDisplayInfo,
            string sourceConfigurationName,
            Guid? excludeConfigId)
        {
            if (product == null)
                throw new ArgumentNullException(nameof(product));
            if (source == null)
                throw new ArgumentNullException(nameof(source));
            if (string.IsNullOrWhiteSpace(name))
                throw new ArgumentException("Configuration name is required.", nameof(name));
            if (IsNameTaken(product, name))
                throw new ArgumentException($"A configuration named '{name}' already exists for this product.", nameof(name));

            // The options and the display rows are cloned so that later edits to the duplicate do
            // not reach the source or the product.
            var duplicate = new ProductConfiguration(name)
            {
                RightClickOptions = source.Clone(),
                DisplayInfoCollection = sourceDisplayInfo != null
                    ? sourceDisplayInfo.Select(d => d.Clone()).ToList()
                    : CopyDisplayInfo(product)
            };

            // Custom Name and Intune Naming Convention must stay unique within a product; a copied value that is
            // empty, the source's own, inherited or already in use is replaced by the target name.
            string customName = duplicate.RightClickOptions.CustomName;
            // An empty Custom Name, or one equal to the source configuration's name, counts as
            // taken by the source. For example, copying "Prod" into "Prod 2" gives a duplicate
            // whose Custom Name is "Prod 2" rather than "Prod".
            bool takenBySource = string.IsNullOrWhiteSpace(customName)
                || (sourceConfigurationName != null && string.Equals(customName.Trim(), sourceConfigurationName.Trim(), StringComparison.OrdinalIgnoreCase));
            // The sibling check is skipped once the name is known to be replaced, because the
            // outcome is the same either way.
            bool collides = !takenBySource && CollidesWithExistingSibling(product, customName, rco => rco.CustomName, excludeConfigId);
            if (takenBySource || collides)
                duplicate.RightClickOptions.CustomName = name;

            // An inherited convention is replaced as well, so the duplicate always ends up with an
            // explicit value, and that value is no longer inherited.
            bool inheritsConvention = duplicate.RightClickOptions.InheritIntuneNamingConvention;
            bool conventionCollides = !inheritsConvention && CollidesWithExistingSibling(product, duplicate.RightClickOptions.IntuneNamingConvention, rco => rco.IntuneNamingConvention, excludeConfigId);
            if (inheritsConvention || conventionCollides)
            {
                duplicate.RightClickOptions.IntuneNamingConvention = name;
                duplicate.RightClickOptions.InheritIntuneNamingConvention = false;
            }

            product.AdditionalConfigurations ??= new List<ProductConfiguration>();
            product.AdditionalConfigurations.Add(duplicate);

            _logger?.LogDebug($"Duplicated configuration '{name}' ({duplicate.ConfigId:D}) for product '{product.Name}' ({product.ProductId:D}). configuration.Name='{duplicate.Name}' RightClickOptions.CustomName='{duplicate.RightClickOptions.CustomName}' AdditionalConfigurations.Count={product.AdditionalConfigurations.Count}");

            return duplicate;
        }

        /// <summary>
        /// Reports whether <paramref name="candidateValue"/> (a Custom Name or an Intune Naming Convention, compared
        /// trimmed and case-insensitively) matches the product's own <see cref="Product.RightClickOptions"/> or any
        /// additional configuration other than <paramref name="excludeConfigId"/>.
        /// </summary>
        private static bool CollidesWithExistingSibling(Product product, string candidateValue, Func<RightClickOptions, string> selector, Guid? excludeConfigId)
        {
            // An empty value never counts as a collision. Callers handle empty Custom Names
            // themselves.
            if (string.IsNullOrWhiteSpace(candidateValue))
                return false;

            string trimmed = candidateValue.Trim();

            // The product's own options take part in the comparison, so a configuration cannot
            // reuse the product's Custom Name or convention.
            if (product.RightClickOptions != null)
            {
                if (string.Equals(selector(product.RightClickOptions)?.Trim(), trimmed, StringComparison.OrdinalIgnoreCase))
                    return true;
            }

            return product.AdditionalConfigurations != null
                && product.AdditionalConfigurations.Any(c =>
                    (!excludeConfigId.HasValue || c.ConfigId != excludeConfigId.Value)
                    && string.Equals(selector(c.RightClickOptions)?.Trim(), trimmed, StringComparison.OrdinalIgnoreCase));
        }

        private static List<DisplayInfo> CopyDisplayInfo(Product product)
        {
            // A product without display rows yields an empty list, never null.
            return product.DisplayInfoCollection?.Select(d => d.Clone()).ToList() ?? new List<DisplayInfo>();
        }

        /// <summary>
        /// Returns false for a null product, a missing list, or a blank name. A blank name is
        /// rejected separately by the callers that create configurations.
        /// </summary>
        public bool IsNameTaken(Product product, string name)
        {
            if (product?.AdditionalConfigurations == null || string.IsNullOrWhiteSpace(name))
                return false;

            string trimmedName = name.Trim();
            return product.AdditionalConfigurations
                .Any(c => string.Equals(c.Name?.Trim(), trimmedName, StringComparison.OrdinalIgnoreCase));
        }

        public bool DeleteConfiguration(Product product, Guid configId)
        {
            if (product?.AdditionalConfigurations == null)
                return false;

            // Removes every entry with this id. The result is true when at least one entry was
            // removed.
            int removed = product.AdditionalConfigurations.RemoveAll(c => c.ConfigId == configId);
            if (removed > 0)
                _logger?.LogDebug($"Deleted configuration {configId:D} from product '{product.Name}' ({product.ProductId:D}).");

            return removed > 0;
        }

        public void SetEnabled(Product product, Guid configId, bool enabled)
        {
            // An unknown product or id is ignored silently. Nothing is thrown.
            var configuration = product?.AdditionalConfigurations?.FirstOrDefault(c => c.ConfigId == configId);
            if (configuration == null)
                return;

            configuration.Enabled = enabled;
            _logger?.LogDebug($"Set configuration {configId:D} on product '{product.Name}' ({product.ProductId:D}) Enabled={enabled}.");
        }
    }
}
