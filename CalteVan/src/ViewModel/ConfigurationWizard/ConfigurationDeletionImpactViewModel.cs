/*
 * Backs a confirmation dialog for deleting a configuration. It takes a non-null impact report and
 * exposes the report's name, items and published-artifact flag for binding. It turns the user's
 * choice into DialogResult: true for delete, false for cancel. A null impact throws in the
 * constructor, so the pass-through properties can read Impact without checks.
 */
using TordeNia;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.Windows.Input;

namespace CalteVan.ViewModel.ConfigurationWizard
{
    public class ConfigurationDeletionImpactViewModel : ViewModelBase
    {
        public override string FeatureUsageKey => "ConfigurationDeletionImpact";

        public ConfigurationDeletionImpactViewModel(ConfigurationDeletionImpact impact) : base(null)
        {
            Impact = impact ?? throw new ArgumentNullException(nameof(impact));
            DeleteCommand = new DelegateCommand(Delete);
            CancelCommand = new DelegateCommand(Cancel);
        }

        public ConfigurationDeletionImpact Impact { get; }
        public string ConfigurationName => Impact.ConfigurationName;
        public List<ConfigurationDeletionImpactItem> Items => Impact.Items;
        public bool HasAnyPublishedArtifacts => Impact.HasAnyPublishedArtifacts;
        public ICommand DeleteCommand { get; }
        public ICommand CancelCommand { get; }

        private void Delete()
        {
            DialogResult = true;
        }

        private void Cancel()
        {
            DialogResult = false;
        }
    }
}
