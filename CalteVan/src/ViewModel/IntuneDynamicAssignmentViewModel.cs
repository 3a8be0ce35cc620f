/*
 * Lists a tenant's dynamic assignment rules for editing in a dialog. The constructor copies
 * tenant.AutomaticDeploymentRules into DynamicAssignments and selects the first rule. New and Edit
 * open the single-rule editor and take its IntuneDeploymentRule.Model on OK, and Remove drops the
 * selected rule. SelectedRule and collection changes keep the commands' enabled state current.
 * Only OnOkExecute writes the list back to the tenant; cancelling leaves the tenant as it was.
 */
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class IntuneDynamicAssignmentViewModel : ViewModelBase
    {
        private IntuneDynamicAssignmentRule _selectedRule;
        private readonly ISubFormFactory _subFormFactory;

        public override string FeatureUsageKey => "IntuneDynamicAssignment";

        public IntuneDynamicAssignmentViewModel(Tenant tenant, ISubFormFactory subFormFactory) : base(null)
        {
            DynamicAssignments = new ObservableCollection<IntuneDynamicAssignmentRule>();
            // The rules are added before CollectionChanged is attached, because its handler uses
            // RemoveADR, which is not created until later.
            foreach (var dar in tenant.AutomaticDeploymentRules)
            {
                DynamicAssignments.Add(dar);
            }

            Tenant = tenant;
            _subFormFactory = subFormFactory;

            DynamicAssignments.CollectionChanged += CollectionChanged;
            NewADR = new DelegateCommand(NewRuleExecute);
            RemoveADR = new DelegateCommand(RemoveRuleExecute, () => DynamicAssignments.Any() && SelectedRule != null);
            EditADR = new DelegateCommand(EditRuleExecute, () => SelectedRule != null);
            DoubleClickCommand = new DelegateCommand(EditRuleExecute, () => SelectedRule != null);
            OkCommand = new DelegateCommand(OnOkExecute);
            CancelCommand = new DelegateCommand(() => DialogResult = false);

            // The first rule is selected only after the commands exist, because the SelectedRule
            // setter re-queries three of them.
            if (DynamicAssignments.Any())
            {
                SelectedRule = DynamicAssignments[0];
            }
        }

        #region Properties

        private Tenant Tenant { get; }
        public ObservableCollection<IntuneDynamicAssignmentRule> DynamicAssignments { get; }
        public ICommand CancelCommand { get; }
        public ICommand EditADR { get; }
        public ICommand NewADR { get; }
        public ICommand OkCommand { get; }
        public ICommand RemoveADR { get; }
        public ICommand DoubleClickCommand { get; }

        public IntuneDynamicAssignmentRule SelectedRule
        {
            get => _selectedRule;
            set
            {
                // Only a real change, as reported by SetProperty, re-queries the Remove, Edit and
                // double-click commands.
                if (SetProperty(ref _selectedRule, value))
                {
                    ((DelegateCommand)RemoveADR).RaiseCanExecuteChanged();
                    ((DelegateCommand)EditADR).RaiseCanExecuteChanged();
                    ((DelegateCommand)DoubleClickCommand).RaiseCanExecuteChanged();
                }
            }
        }

        #endregion Properties

        #region Methods

        private void CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            ((DelegateCommand)RemoveADR).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// The editor's Model takes the selected rule's place at the same index, which is read
        /// before Remove. Example: editing the second of three rules puts the result back at index
        /// 1 and selects it.
        /// </summary>
        private void EditRuleExecute()
        {
            var dynamicAssignmentRuleView = _subFormFactory.CreateIntuneDynamicAssignmentRuleView(SelectedRule, Tenant).OwnedBy(this);

            if (dynamicAssignmentRuleView.ShowDialog() == true)
            {
                var dynamicAssignmentRuleViewModel = dynamicAssignmentRuleView.DataContext as IntuneDynamicAssignmentRuleViewModel;

                var index = DynamicAssignments.IndexOf(SelectedRule);

                DynamicAssignments.Remove(SelectedRule);
                DynamicAssignments.Insert(index, dynamicAssignmentRuleViewModel.IntuneDeploymentRule.Model);

                SelectedRule = DynamicAssignments[index];
            }
        }

        /// <summary>
        /// Clears and refills the tenant's list so that it matches DynamicAssignments, in the same
        /// order.
        /// </summary>
        private void OnOkExecute()
        {
            Tenant.AutomaticDeploymentRules.Clear();

            Tenant.AutomaticDeploymentRules.AddRange(DynamicAssignments);

            DialogResult = true;
        }

        private void NewRuleExecute()
        {
            var dynamicAssignmentRuleView = _subFormFactory.CreateIntuneDynamicAssignmentRuleView(new IntuneDynamicAssignmentRule(), Tenant).OwnedBy(this);

            if (dynamicAssignmentRuleView.ShowDialog() == true)
            {
                var dynamicAssignmentRuleViewModel = dynamicAssignmentRuleView.DataContext as IntuneDynamicAssignmentRuleViewModel;

                DynamicAssignments.Add(dynamicAssignmentRuleViewModel.IntuneDeploymentRule.Model);
                SelectedRule = dynamicAssignmentRuleViewModel.IntuneDeploymentRule.Model;
            }
        }

        /// <summary>
        /// After removal the first remaining rule is selected, or null when the list is empty,
        /// which disables Remove and Edit.
        /// </summary>
        private void RemoveRuleExecute()
        {
            DynamicAssignments.Remove(SelectedRule);

            SelectedRule = DynamicAssignments.Any() ? DynamicAssignments[0] : null;
        }

        #endregion Methods
    }
}
