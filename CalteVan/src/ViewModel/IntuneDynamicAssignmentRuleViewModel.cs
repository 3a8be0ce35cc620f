/*
 * Edits one dynamic assignment rule in a dialog. The constructor wraps a clone of the rule and
 * copies its filters into the Rules list and its assignments into Assignments, and the dialog
 * works on these. LoadAsync fills in group names for the existing assignments. The filter dialogs
 * change filter values and then refresh the EnabledFilters view, and the assignment manager
 * replaces Assignments and resolves their group names. The OK and preview commands stay disabled
 * until ValidateInput passes. Only OnOkExecute writes Rules and Assignments back into the wrapped
 * rule, then closes with DialogResult true.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Repositories.Interfaces;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.ViewModel.Intune.AssignmentManager;
using CalteVan.Wrapper;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.ViewModel
{
    public class IntuneDynamicAssignmentRuleViewModel : ViewModelBase
    {
        private readonly IIntuneClient _intuneClient;
        private readonly Tenant _tenant;
        private IWebProxy _webProxy;
        private readonly IPackageRepository _packageRepository;
        private readonly ISubFormFactory _subFormFactory;
        /// <summary>
        /// Backs EnabledFilters with a filtered view over the plain Rules list. That list raises no
        /// change events of its own, so the view must be refreshed by hand after a filter's Enabled
        /// flag changes.
        /// </summary>
        private readonly CollectionViewSource EnabledFiltersCVS = new CollectionViewSource();
        public IntuneDynamicAssignmentRuleViewModel(IntuneDynamicAssignmentRule intuneDeploymentRule, Tenant tenant, IPackageRepository packageRepository, IWebProxy webProxy, IIntuneClient intuneClient, ISubFormFactory subFormFactory) : base(null)
        {
            // The wrapper holds intuneDeploymentRule.Clone(), not the argument itself; the parent
            // dialog reads the edited rule back from IntuneDeploymentRule.Model after OK.
            IntuneDeploymentRule = new IntuneDynamicAssignmentRuleWrapper(intuneDeploymentRule.Clone());
            IntuneDeploymentRule.PropertyChanged += Wrapper_PropertyChanged;
            _intuneClient = intuneClient;
            _tenant = tenant;
            _webProxy = webProxy;
            _packageRepository = packageRepository;
            _subFormFactory = subFormFactory;

            ShowFilterRule = new DelegateCommand<IntuneDynamicAssignmentFilter>(ShowFilterRuleMethod);
            AddFilterToRule = new DelegateCommand(AddFilterExecute);
            OkCommand = new DelegateCommand(OnOkExecute, ValidateInput);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            LoadPreview = new DelegateCommand(ShowPreview, ValidateInput);
            ManageAssignments = new DelegateCommand(async () => await ManageAssignmentsExecute());

            // Rules holds the same filter objects as the wrapper's Rules but in a separate list,
            // so OnOkExecute can clear the wrapper's list without emptying this one.
            Rules = new List<IntuneDynamicAssignmentFilter>();

            foreach (var rule in IntuneDeploymentRule.Rules)
            {
                Rules.Add(rule);
            }

            // Each Refresh of this view raises CollectionChanged, and FiltersChanged uses that to
            // re-query the OK and preview commands.
            EnabledFiltersCVS.Source = Rules;
            EnabledFilters = EnabledFiltersCVS.View;
            EnabledFilters.Filter = IsEnabled;
            EnabledFilters.CollectionChanged += FiltersChanged;

            Assignments = new ObservableCollection<MobileAppAssignment>();

            // Assignments holds Clone() results of the wrapper's items; OnOkExecute is the only
            // place they are written back into the wrapper.
            foreach (var deploymentRuleAssignment in IntuneDeploymentRule.Assignments.Items)
            {
                Assignments.Add(deploymentRuleAssignment.Clone());
            }

            IntuneDeploymentRule.Name = IntuneDeploymentRule.Name;
        }

        /// <summary>
        /// Group names are looked up only when there are assignments to show; the lookup runs
        /// inside ExecuteWithLoadingAsync and ends by rebuilding Assignments.
        /// </summary>
        public override async Task LoadAsync()
        {
            if (Assignments.Count > 0)
            {
                async Task action() => await ResolveGroupName(Assignments.ToList());
                await ExecuteWithLoadingAsync(action, "performing operation");
            }
        }

        public ICommand AddFilterToRule { get; }
        public ICommand CancelCommand { get; }
        public ICommand LoadPreview { get; }
        public ICommand ManageAssignments { get; }
        public ICommand OkCommand { get; }
        public ICommand ShowFilterRule { get; private set; }
        public ObservableCollection<MobileAppAssignment> Assignments { get; private set; }
        public List<IntuneDynamicAssignmentFilter> Rules { get; set; }
        public ICollectionView EnabledFilters { get; private set; }
        public IntuneDynamicAssignmentRuleWrapper IntuneDeploymentRule { get; set; }

        /// <summary>
        /// Re-runs IsEnabled over Rules; the Reset this raises reaches FiltersChanged and so
        /// updates the OK and preview commands.
        /// </summary>
        private void AddFilterExecute()
        {
            EnabledFilters.Refresh();
        }

        private void FiltersChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
            ((DelegateCommand)LoadPreview).RaiseCanExecuteChanged();
        }

        private bool IsEnabled(object obj)
        {
            var filter = obj as IntuneDynamicAssignmentFilter;
            return filter.Enabled;
        }

        /// <summary>
        /// Opens the assignment manager with a snapshot of the current assignments. On OK the
        /// manager's items replace Assignments and their group names are resolved; on cancel
        /// nothing changes.
        /// </summary>
        private async Task ManageAssignmentsExecute()
        {
            var view = _subFormFactory.CreateIntuneAssignmentManagerView(_tenant, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none, Assignments.ToList(), IntuneDeploymentRule.Name, true, false, false, true, true, false, false).OwnedBy(this);

            if (view.ShowDialog() == true)
            {
                var assignmentViewModel = view.DataContext as ManageAssignmentsViewModel;

                var intuneAssignments = assignmentViewModel.Assignments;
                Assignments.Clear();

                foreach (var assignment in intuneAssignments.Items)
                {
                    Assignments.Add(assignment);
                }

                // ResolveGroupName changes and reloads the listed items, and the following reload
                // clones the result once more, again showing the groupId for any empty name.
                await ResolveGroupName(Assignments.ToList());

                ReloadObservableCollection(Assignments.ToList());
            }
        }

        /// <summary>
        /// The wrapper's Rules list is cleared and replaced by this view model's Rules, and its
        /// assignment items are replaced by the current Assignments, before the dialog closes with
        /// true.
        /// </summary>
        private void OnOkExecute()
        {
            IntuneDeploymentRule.Assignments.Items.Clear();
            IntuneDeploymentRule.Rules.Clear();

            IntuneDeploymentRule.Rules = Rules;

            foreach (var assignment in Assignments)
            {
                IntuneDeploymentRule.Assignments.Items.Add(assignment);
            }

            DialogResult = true;
        }

        /// <summary>
        /// Rebuilds Assignments from clones of source. All clones are taken before Clear, so source
        /// may hold the same items as Assignments. Adding fresh items makes the bound list raise an
        /// Add event for each entry. Example: a target with groupId g1 and an empty groupName is
        /// shown with groupName g1.
        /// </summary>
        private void ReloadObservableCollection(List<MobileAppAssignment> source)
        {
            var items = source.Select(item => item.Clone()).ToList();

            Assignments.Clear();

            foreach (var item in items)
            {
                if (string.IsNullOrEmpty(item.target.groupName))
                {
                    item.target.groupName = item.target.groupId;
                }

                Assignments.Add(item);
            }
        }

        /// <summary>
        /// Sets target.groupName on each item in the given list. All Users and All Devices get
        /// fixed labels, and each non-empty groupId gets an API lookup, awaited one at a time. A
        /// null assignment or target is skipped, and other targets with no groupId are left as they
        /// are. The list is then reloaded into Assignments.
        /// </summary>
        private async Task ResolveGroupName(List<MobileAppAssignment> assignments)
        {
            foreach (var assignment in assignments)
            {
                if (assignment?.target is null)
                {
                    continue;
                }

                if (assignment.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers)
                {
                    assignment.target.groupName = "All Users";
                    continue;
                }
                if (assignment.target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices)
                {
                    assignment.target.groupName = "All Devices";
                    continue;
                }

                if (!string.IsNullOrEmpty(assignment.target.groupId))
                {
                    // The call's result is stored as groupName even if it is empty;
                    // ReloadObservableCollection then shows the groupId in its place.
                    var result = await ExecuteConfigApiCallAsync(() => _intuneClient.GetGroupName(_tenant.Id, assignment.target.groupId, assignment.target.odataType), $"resolving group name for {assignment.target.groupId}", "Error Resolving Group Name", assignment.target.groupId);
                    assignment.target.groupName = result;
                }
            }

            ReloadObservableCollection(assignments);
        }

        /// <summary>
        /// Opens the editor that matches the filter's type and writes its result into
        /// filter.Values. A cancelled dialog or an unlisted type changes nothing, but the view is
        /// refreshed in every case.
        /// </summary>
        private void ShowFilterRuleMethod(IntuneDynamicAssignmentFilter filter)
        {
            switch (filter.FilterType)
            {
                case IntuneADRFilterType.Severity:
                    var severityView = _subFormFactory.CreateIntuneDynamicAssignmentSeverityRuleView(filter.Values).OwnedBy(this);

                    if (severityView.ShowDialog() == true)
                    {
                        var viewModel = severityView.DataContext as DynamicAssignmentSeverityRuleViewModel;

                        foreach (var selectedFilter in viewModel.Rules)
                        {
                            // Enabled flags are copied back by matching Value; First throws if the
                            // dialog returns a Value that filter.Values does not contain.
                            filter.Values.First(f => f.Value == selectedFilter.Value).Enabled = selectedFilter.Enabled;
                        }
                    }
                    break;
                case IntuneADRFilterType.Title:
                    var titleView = _subFormFactory.CreateIntuneDynamicAssignmentTitleRuleView(filter).OwnedBy(this);

                    if (titleView.ShowDialog() == true)
                    {
                        var viewModel = titleView.DataContext as DynamicAssignmentRuleTitleViewModel;
                        // Title values are replaced as a whole by the dialog's list rather than
                        // matched by Value, so the set of values itself can change here.
                        filter.Values.Clear();
                        filter.Values.AddRange(viewModel.Rules.ToList());
                    }

                    break;
                case IntuneADRFilterType.UpdateClassification:
                    var classificationView = _subFormFactory.CreateIntuneDynamicAssignmentClassificationRuleView(filter.Values).OwnedBy(this);

                    if (classificationView.ShowDialog() == true)
                    {
                        var viewModel = classificationView.DataContext as DynamicAssignmentClassificationRuleViewModel;

                        foreach (var selectedFilter in viewModel.Rules)
                        {
                            filter.Values.First(f => f.Value == selectedFilter.Value).Enabled = selectedFilter.Enabled;
                        }
                    }
                    break;
                case IntuneADRFilterType.HasCVE:
                    // HasCVE (true/false) has no dialog; clicking it flips every value's Enabled flag.
                    foreach (var filterValue in filter.Values)
                    {
                        filterValue.Enabled = !filterValue.Enabled;
                    }
                    break;
            }

            AddFilterExecute();
        }

        private void ShowPreview()
        {
            var view = _subFormFactory.CreateEvaluateDynamicAssignmentView(_tenant.Id, IntuneDeploymentRule.Model).OwnedBy(this);

            view.ShowDialog();
        }

        /// <summary>
        /// Enabled when the wrapper has no errors, at least one rule is enabled, and every enabled
        /// rule has a FriendlyRule with non-space text. Example: rules A (enabled, FriendlyRule
        /// "x") and B (enabled, FriendlyRule " ") give false; disabling B gives true.
        /// </summary>
        private bool ValidateInput()
        {
            if (!IntuneDeploymentRule.HasErrors && IntuneDeploymentRule.Rules.Any(idr => idr.Enabled))
            {
                return IntuneDeploymentRule.Rules.Where(idr => idr.Enabled).All(r => !string.IsNullOrWhiteSpace(r.FriendlyRule));
            }

            return false;
        }

        /// <summary>
        /// Only Name changes are handled here; filter changes reach the commands through
        /// FiltersChanged.
        /// </summary>
        private void Wrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            switch (e.PropertyName)
            {
                case nameof(IntuneDynamicAssignmentRuleWrapper.Name):
                    ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
                    ((DelegateCommand)LoadPreview).RaiseCanExecuteChanged();
                    break;
            }
        }
    }
}
