using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.Wrapper
{
    /// <summary>
    /// The filter of a scan's application list. Name, vendor, enabled-only and language apply as
    /// they are typed; the device count and its comparison apply only through ApplyCountFilter
    /// (the Query button), so the grid keeps matching the last queried count.
    /// </summary>
    public class ManagedAppFilterWrapper : ModelWrapper<ManagedAppFilter>
    {
        private static readonly ManagedAppFilter Defaults = new ManagedAppFilter();

        private int _appliedAppCountFilter;
        private ComparisonOperator _appliedComparisonOperator;

        public ManagedAppFilterWrapper(ManagedAppFilter model) : base(model)
        {
            _appliedAppCountFilter = model.AppCountFilter;
            _appliedComparisonOperator = model.ComparisonOperator;
            SelectedLanguages.CollectionChanged += (_, _) => RaisePropertyChanged(nameof(SelectedLanguages));
        }

        public string AppNameFilter
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public string AppVendorFilter
        {
            get => GetValue<string>();
            set => SetValue(value);
        }

        public bool AppEnabledFilter
        {
            get => GetValue<bool>();
            set => SetValue(value);
        }

        public int AppCountFilter
        {
            get => GetValue<int>();
            set => SetValue(value);
        }

        public ComparisonOperator ComparisonOperator
        {
            get => GetValue<ComparisonOperator>();
            set => SetValue(value);
        }

        /// <summary>The device count that the list is filtered by since the last ApplyCountFilter.</summary>
        public int AppliedAppCountFilter
        {
            get => _appliedAppCountFilter;
            private set => SetProperty(ref _appliedAppCountFilter, value);
        }

        /// <summary>The comparison that the list is filtered by since the last ApplyCountFilter.</summary>
        public ComparisonOperator AppliedComparisonOperator
        {
            get => _appliedComparisonOperator;
            private set => SetProperty(ref _appliedComparisonOperator, value);
        }

        /// <summary>The languages of the loaded applications, offered for the language filter.</summary>
        public ObservableCollection<string> LanguageOptions { get; } = new ObservableCollection<string>();

        /// <summary>The chosen languages; none chosen lets every language through.</summary>
        public ObservableCollection<string> SelectedLanguages { get; } = new ObservableCollection<string>();

        /// <summary>
        /// Takes the typed count and comparison as the applied ones; refused (false) while the
        /// filter has errors.
        /// </summary>
        public bool ApplyCountFilter()
        {
            if (HasErrors)
                return false;

            AppliedAppCountFilter = AppCountFilter;
            AppliedComparisonOperator = ComparisonOperator;
            return true;
        }

        /// <summary>Puts every criterion back to its default and applies the default count.</summary>
        public void Reset()
        {
            AppNameFilter = Defaults.AppNameFilter;
            AppVendorFilter = Defaults.AppVendorFilter;
            AppEnabledFilter = Defaults.AppEnabledFilter;
            AppCountFilter = Defaults.AppCountFilter;
            ComparisonOperator = Defaults.ComparisonOperator;
            SelectedLanguages.Clear();
            ApplyCountFilter();
        }

        /// <summary>
        /// Offers the distinct, non-empty languages given; chosen languages no longer offered are
        /// dropped.
        /// </summary>
        public void SetLanguageOptions(IEnumerable<string> languages)
        {
            var options = (languages ?? Enumerable.Empty<string>())
                .Where(l => !string.IsNullOrWhiteSpace(l))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .OrderBy(l => l, StringComparer.OrdinalIgnoreCase)
                .ToList();

            LanguageOptions.Clear();
            foreach (var option in options)
                LanguageOptions.Add(option);

            foreach (var selected in SelectedLanguages.Where(s => !options.Contains(s, StringComparer.OrdinalIgnoreCase)).ToList())
                SelectedLanguages.Remove(selected);
        }

        public bool MatchesLanguage(string language)
        {
            return SelectedLanguages.Count == 0
                || SelectedLanguages.Contains(language ?? string.Empty, StringComparer.OrdinalIgnoreCase);
        }

        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            if (propertyName == nameof(AppCountFilter) && AppCountFilter < 0)
                yield return "The device count can't be negative";
        }
    }
}
