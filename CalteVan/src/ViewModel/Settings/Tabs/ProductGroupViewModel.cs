using CalteVan.Models.Badges;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Text.RegularExpressions;
using static TordeNia.Product;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// One tile of the product grid: the variants of a product (same vendor and base name, e.g.
    /// "Reader (x64)" and "Reader (x86)"), told apart by their tags.
    /// </summary>
    public class ProductGroupViewModel : BindableBase
    {
        private static readonly Regex ParenthesizedPart = new Regex(@"\(([^()]*)\)", RegexOptions.Compiled);
        private static readonly Regex Whitespace = new Regex(@"\s+", RegexOptions.Compiled);

        private bool _isExpanded;
        private bool _isDepsOpen;
        private bool _isConfigsOpen;

        public ProductGroupViewModel(string name, List<ProductWrapper> variants)
        {
            Name = name;
            Variants = variants ?? new List<ProductWrapper>();
        }

        public string Name { get; }

        public List<ProductWrapper> Variants { get; }

        /// <summary>The variant the tile shows first.</summary>
        public ProductWrapper PrimaryVariant => Variants.FirstOrDefault();

        public VendorWrapper Vendor => PrimaryVariant?.Vendor;

        public bool HasMultipleVariants => Variants.Count > 1;

        /// <summary>True while a variant is (partly) selected; setting it selects or clears every variant.</summary>
        public bool? IsAnySelected
        {
            get => Variants.Any(v => v.Selected != false);
            set
            {
                foreach (ProductWrapper variant in Variants)
                {
                    variant.Selected = value;
                }

                RaisePropertyChanged();
            }
        }

        public bool IsExpired => Variants.Any(v => v.IsExpired);

        public bool InPublicCatalog => Variants.Any(v => v.InPublicCatalog);

        public bool HasMissingCloudContent => Variants.Any(v => v.HasMissingCloudContent);

        public bool IsExcludedFromAutoEnroll => Variants.Count > 0 && Variants.All(v => v.IsExcludedFromAutoEnroll);

        /// <summary>The badges of all variants, each once.</summary>
        public IReadOnlyList<ProductBadge> Badges => Variants.SelectMany(v => v.Badges).Distinct().ToList();

        public bool IsExpanded { get => _isExpanded; set => SetProperty(ref _isExpanded, value); }

        /// <summary>Whether the dependencies popup is open.</summary>
        public bool IsDepsOpen { get => _isDepsOpen; set => SetProperty(ref _isDepsOpen, value); }

        /// <summary>Whether the configurations popup is open.</summary>
        public bool IsConfigsOpen { get => _isConfigsOpen; set => SetProperty(ref _isConfigsOpen, value); }

        /// <summary>
        /// The name without its parenthesized parts ("Reader (x64) (MSI)" gives "Reader"); the
        /// variants of one product share it.
        /// </summary>
        public static string GetBaseProductName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                return string.Empty;
            }

            string stripped = Whitespace.Replace(ParenthesizedPart.Replace(name, " "), " ").Trim();
            return stripped.Length > 0 ? stripped : name.Trim();
        }

        /// <summary>
        /// The tags that tell a variant apart: the parenthesized parts of its name, its language and
        /// its installer type (when known), each once.
        /// </summary>
        public static IReadOnlyList<string> ExtractTags(string name, string language, InstallerTypeOptions installerType)
        {
            var tags = new List<string>();
            foreach (Match match in ParenthesizedPart.Matches(name ?? string.Empty))
            {
                tags.AddRange(match.Groups[1].Value.Split(',').Select(t => t.Trim()).Where(t => t.Length > 0));
            }

            if (!string.IsNullOrWhiteSpace(language))
            {
                tags.Add(language.Trim());
            }

            if (installerType != InstallerTypeOptions.Unknown)
            {
                tags.Add(installerType.ToString());
            }

            return tags.Distinct(StringComparer.OrdinalIgnoreCase).ToList();
        }

        /// <summary>A variant changed: the aggregates that read it are raised again.</summary>
        public void OnVariantPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(ProductWrapper.Selected):
                    RaisePropertyChanged(nameof(IsAnySelected));
                    break;
                case nameof(ProductWrapper.Badges):
                    RaisePropertyChanged(nameof(Badges));
                    break;
            }
        }

        public void NotifyExcludedFromAutoEnrollChanged() => RaisePropertyChanged(nameof(IsExcludedFromAutoEnroll));

        public void NotifyIsExpiredChanged() => RaiseWithBadges(nameof(IsExpired));

        public void NotifyInPublicCatalogChanged() => RaiseWithBadges(nameof(InPublicCatalog));

        public void NotifyHasMissingCloudContentChanged() => RaiseWithBadges(nameof(HasMissingCloudContent));

        public void NotifyConfigurationsChanged() => RaisePropertyChanged(nameof(Variants));

        public void InvalidateBadges() => RaisePropertyChanged(nameof(Badges));

        private void RaiseWithBadges(string propertyName)
        {
            RaisePropertyChanged(propertyName);
            RaisePropertyChanged(nameof(Badges));
        }
    }
}
