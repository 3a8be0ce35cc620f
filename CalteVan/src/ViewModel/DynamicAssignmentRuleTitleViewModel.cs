/*
 * Edits a free-text list of rule values. The user types text, adds it as an enabled rule, and
 * selects and removes rules; OK is available only while the list is not empty. Command
 * availability stays in step through the setters, which raise CanExecuteChanged for Add and
 * Remove. The collection's CollectionChanged event does the same for OK.
 */
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Input;
using TordeNia.Intune;
using CalteVan.UIResources;

namespace CalteVan.ViewModel
{
    public class DynamicAssignmentRuleTitleViewModel : ViewModelBase
    {
        private IntuneADRFilterValue _selectedItem;
        private string _textFilter;

        public DynamicAssignmentRuleTitleViewModel(IntuneDynamicAssignmentFilter filter) : base()
        {
            // filter.Values must not be null, because Any throws on a null source.
            if (filter.Values.Any())
            {
                foreach (var value in filter.Values)
                {
                    Rules.Add(value);
                }
            }

            // Add needs non-blank text with no comma. For example, "abc" enables it, while "a,b"
            // or "   " disables it.
            this.AddCommand = new DelegateCommand(AddRuleExecute, () => !string.IsNullOrWhiteSpace(TextFilter) && !ContainsComma);
            this.RemoveCommand = new DelegateCommand(RemoveRuleExecute, () => SelectedItem != null);
            this.OkCommand = new DelegateCommand(() => DialogResult = true, () => Rules.Any());
            this.CancelCommand = new DelegateCommand(() => DialogResult = false);
            // The handler is attached after the initial fill, so those adds do not raise it. OK
            // still evaluates Rules.Any() when first queried.
            this.Rules.CollectionChanged += RuleCollectionChanged;
        }

        public ObservableCollection<IntuneADRFilterValue> Rules { get; set; } = new ObservableCollection<IntuneADRFilterValue>();
        public ICommand AddCommand { get; }
        public new ICommand CancelCommand { get; }

        /// <summary>
        /// A computed property, so the TextFilter setter has to raise its change notification by
        /// hand.
        /// </summary>
        public bool ContainsComma => !string.IsNullOrEmpty(TextFilter) && TextFilter.Contains(",");

        public string FriendlyName { get; set; }

        public new ICommand OkCommand { get; }

        public ICommand RemoveCommand { get; }

        public string RuleName { get; set; }

        public IntuneADRFilterValue SelectedItem
        {
            get => _selectedItem;
            set
            {
                // SetProperty returns true only when the value actually changed, so reselecting
                // the same item does not trigger a re-query.
                if (SetProperty(ref _selectedItem, value)) ((DelegateCommand)RemoveCommand).RaiseCanExecuteChanged();
            }
        }

        public string TextFilter
        {
            get => _textFilter;
            set
            {
                // Both ContainsComma and Add's availability depend on the text, so both are
                // refreshed on every real change.
                if (SetProperty(ref _textFilter, value))
                {
                    RaisePropertyChanged("ContainsComma");
                    ((DelegateCommand)AddCommand).RaiseCanExecuteChanged();
                }
            }
        }

        private void AddRuleExecute()
        {
            if (!string.IsNullOrEmpty(TextFilter))
            {
                var rule = new IntuneADRFilterValue
                {
                    Enabled = true,
                    Value = TextFilter
                };

                Rules.Add(rule);
                // Clearing through the property runs the setter, which disables Add until new text
                // is typed.
                TextFilter = string.Empty;
            }
        }

        private void RemoveRuleExecute()
        {
            // Matching is by Value using ==, not by item. With duplicate values, the first
            // matching entry is removed. First throws if no entry matches.
            var itemToRemove = Rules.First(x => x.Value == SelectedItem.Value);
            Rules.Remove(itemToRemove);
        }

        /// <summary>
        /// Any add or remove re-queries OK, so removing the last rule disables it.
        /// </summary>
        private void RuleCollectionChanged(object sender, NotifyCollectionChangedEventArgs e) => ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
    }
}
