/*
 * Shows a list of rule values that the user can enable or disable, and closes the dialog with a
 * true or false result. The constructor copies the incoming rules into an observable collection
 * and attaches a filter to that collection's default view, which hides three classification values
 * from the bound list while keeping them in Rules. OK can run only while at least one rule is
 * enabled. The view must invoke RuleEnabledChanged after toggling a rule so that OK re-queries its
 * state.
 */
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows.Data;
using System.Windows.Input;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    public class DynamicAssignmentClassificationRuleViewModel : ViewModelBase, IDynamicAssignmentListRuleViewModel
    {
        private readonly ICollectionView _ruleView;

        public DynamicAssignmentClassificationRuleViewModel(List<IntuneADRFilterValue> rules) : base()
        {
            Rules = new ObservableCollection<IntuneADRFilterValue>();

            // The default view is the one bound controls use, so filtering it hides entries from
            // display without removing them from Rules.
            _ruleView = CollectionViewSource.GetDefaultView(Rules);
            _ruleView.Filter = RuleFilter;
            foreach (var rule in rules)
            {
                Rules.Add(rule);
            }
            // An empty list, or one with every rule disabled, leaves OK unavailable.
            this.OkCommand = new DelegateCommand(() => this.DialogResult = true, () => this.Rules.Any(x=>x.Enabled));
            this.CancelCommand = new DelegateCommand(() => this.DialogResult = false);
            // Flipping Enabled on an item raises no collection event, so the re-query has to be
            // requested through this command.
            this.RuleEnabledChanged = new DelegateCommand(() => ((DelegateCommand)this.OkCommand).RaiseCanExecuteChanged());
        }

        public new ICommand CancelCommand { get; }
        public new ICommand OkCommand { get; }
        public ICommand RuleEnabledChanged { get; }
        public string FriendlyRule { get; set; }
        public ICollection<IntuneADRFilterValue> Rules { get; set; }

        private bool RuleFilter(object obj)
        {
            var rule = (IntuneADRFilterValue)obj;
            var excludeMe = new List<string>
            {
                "All",
                "None",
                "ExcludeStandardProductUpdates"
            };

            // Only values of type WsusPackageUpdateClassification whose name is one of the three
            // listed are hidden. Strings and values of any other type always stay visible.
            return !(rule.Value is WsusPackageUpdateClassification classification && excludeMe.Contains(classification.ToString()));
        }
    }
}
