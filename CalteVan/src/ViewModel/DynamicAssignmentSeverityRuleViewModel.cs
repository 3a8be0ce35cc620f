/*
 * Shows a list of severity rule values that the user can enable or disable, and closes the dialog
 * with a true or false result. The incoming rules are copied into an observable collection whose
 * default view is filtered. OK is available only while some rule is enabled, and the view calls
 * RuleEnabledChanged after each toggle to refresh that.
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
    public class DynamicAssignmentSeverityRuleViewModel : ViewModelBase, IDynamicAssignmentListRuleViewModel
    {
        private readonly ICollectionView _ruleView;

        public DynamicAssignmentSeverityRuleViewModel(List<IntuneADRFilterValue> rules) : base()
        {
            Rules = new ObservableCollection<IntuneADRFilterValue>();


            // Attach the filter to the default view before filling, so entries rated None stay
            // in Rules but never show in the bound list.
            _ruleView = CollectionViewSource.GetDefaultView(Rules);
            _ruleView.Filter = RuleFilter;
            foreach (var rule in rules)
            {
                Rules.Add(rule);
            }
            // With no rules, or with every rule disabled, OK stays unavailable.
            this.OkCommand = new DelegateCommand(() => this.DialogResult = true, () => this.Rules.Any(x => x.Enabled));
            this.CancelCommand = new DelegateCommand(() => this.DialogResult = false);
            // Changing an item's Enabled flag raises no CollectionChanged, so this command is how
            // OK gets re-queried.
            this.RuleEnabledChanged = new DelegateCommand(() => ((DelegateCommand)this.OkCommand).RaiseCanExecuteChanged());
        }

        public new ICommand CancelCommand { get; }
        public new ICommand OkCommand { get; }
        public ICommand RuleEnabledChanged { get; }
        public ICollection<IntuneADRFilterValue> Rules { get; set; }

        private bool RuleFilter(object obj)
        {
            var rule = (IntuneADRFilterValue)obj;

            // The static Equals compares boxed enum values by value. A rule with a null Value, or
            // any non-rating value, stays visible.
            return !Equals(rule.Value, WsusSecurityRating.None);
        }
    }
}
