using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using CalteVan.DI;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using TallaLin.Interfaces;
using TordeNia;
using TordeNia.Wsus;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel.Wsus
{
    /// <summary>What the WSUS Update Manager does to the selected published updates.</summary>
    public enum WsusUpdateModification
    {
        Decline,
        Undecline,
        Hide,
        Show,
        Resign,
        Delete,
        Extract
    }

    /// <summary>
    /// The WSUS Update Manager: a three-step wizard that lists the updates published to WSUS, takes a
    /// modification (decline, undecline, hide or show in the console, re-sign, delete, extract) and
    /// applies it to the selected updates through the service.
    /// </summary>
    public class UpdatesModificationWizardViewModel : ViewModelBase
    {
        public const int SelectUpdatesStep = 1;
        public const int ChooseModificationStep = 2;
        public const int SummaryStep = 3;

        private readonly HashSet<string> _enabledProductNames;
        private readonly IWsusService _wsusService;
        private readonly ISubFormFactory _subFormFactory;
        private readonly IRegistry _registry;
        private int _currentStep = SelectUpdatesStep;
        private string _updateFilter;
        private bool _showOnlyEnabledProducts;
        private WsusUpdateModification _modification = WsusUpdateModification.Decline;
        private string _resultText;

        public UpdatesModificationWizardViewModel(
            CoreSettings coreSettings,
            List<SearchPattern> enabledProducts,
            bool enableResign,
            IWsusService wsusService,
            ISubFormFactory subFormFactory,
            IProgressService progressService,
            ILoggerFactory loggerFactory,
            IEventAggregator eventAggregator,
            IServiceProvider serviceProvider = null,
            IRegistry registry = null)
            : base(loggerFactory)
        {
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));
            _subFormFactory = subFormFactory;
            _registry = registry;
            ProgressService = progressService;
            EventAggregator = eventAggregator;
            EnableResign = enableResign;
            _enabledProductNames = new HashSet<string>((enabledProducts ?? new List<SearchPattern>())
                .Select(p => p.Product), StringComparer.OrdinalIgnoreCase);
            _showOnlyEnabledProducts = _enabledProductNames.Count > 0;
            Title = "Update Manager";
            WizardTitle = "WSUS Update Manager";

            Modifications = Enum.GetValues(typeof(WsusUpdateModification)).Cast<WsusUpdateModification>()
                .Where(m => m != WsusUpdateModification.Resign || enableResign).ToList();

            View = System.Windows.Data.CollectionViewSource.GetDefaultView(AvailableUpdates);
            View.Filter = item => item is UpdateItemWrapper update && Matches(update);
            View.SortDescriptions.Add(new SortDescription(nameof(UpdateItemWrapper.Title), ListSortDirection.Ascending));

            NextCommand = new DelegateCommand(() => CurrentStep++, CanGoNext);
            BackCommand = new DelegateCommand(() => CurrentStep--, () => CurrentStep > SelectUpdatesStep && !IsLoading);
            FinishCommand = new DelegateCommand(async () => await FinishAsync(), () => CurrentStep == SummaryStep && SelectedUpdates.Count > 0 && !IsLoading);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            SelectAllUpdatesCommand = new DelegateCommand(() => SetSelection(View.Cast<UpdateItemWrapper>(), true));
            ClearUpdatesCommand = new DelegateCommand(() => SetSelection(AvailableUpdates, false));
        }

        /// <summary>A published update as a selectable row of the wizard.</summary>
        public class UpdateItemWrapper : BindableBase, ISelectable
        {
            private bool _isSelected;

            public UpdateItemWrapper(WsusUpdateDto update)
            {
                Update = update ?? throw new ArgumentNullException(nameof(update));
            }

            public WsusUpdateDto Update { get; }
            public string Id => Update.ID.ToString();
            public string Title => Update.Title;
            public string Vendor => Update.Vendor;
            public string Product => Update.Product;
            public string Classification => Update.Classification.ToString();
            public string State => Update.IsDeclined ? "Declined" : Update.IsApproved ? "Approved" : Update.State.ToString();
            public DateTime CreationDate => Update.CreationDate;
            public bool HasContent => Update.ContentPaths != null && Update.ContentPaths.Count > 0;

            public bool IsSelected
            {
                get => _isSelected;
                set => SetProperty(ref _isSelected, value);
            }
        }

        public string WizardTitle { get; }

        public bool EnableResign { get; }

        public ObservableCollection<UpdateItemWrapper> AvailableUpdates { get; } = new ObservableCollection<UpdateItemWrapper>();

        public ICollectionView View { get; }

        public List<UpdateItemWrapper> SelectedUpdates => AvailableUpdates.Where(u => u.IsSelected).ToList();

        public IReadOnlyList<WsusUpdateModification> Modifications { get; }

        public int TotalSteps => SummaryStep;

        public int CurrentStep
        {
            get => _currentStep;
            set
            {
                if (SetProperty(ref _currentStep, Math.Max(SelectUpdatesStep, Math.Min(SummaryStep, value))))
                {
                    RaiseStepProperties();
                }
            }
        }

        public string CurrentStepTitle => CurrentStep switch
        {
            SelectUpdatesStep => "Select updates",
            ChooseModificationStep => "Choose the modification",
            _ => "Summary"
        };

        public string CurrentStepDescription => CurrentStep switch
        {
            SelectUpdatesStep => "Select the published updates to modify.",
            ChooseModificationStep => "Choose what to do with the selected updates.",
            _ => "Review the modification and click Finish to apply it."
        };

        public double StepProgress => 100.0 * CurrentStep / TotalSteps;

        /// <summary>Search text: title, vendor or product, any case.</summary>
        public string UpdateFilter
        {
            get => _updateFilter;
            set
            {
                if (SetProperty(ref _updateFilter, value))
                {
                    View.Refresh();
                }
            }
        }

        /// <summary>Lists only the updates of the products enabled for WSUS.</summary>
        public bool ShowOnlyEnabledProducts
        {
            get => _showOnlyEnabledProducts;
            set
            {
                if (SetProperty(ref _showOnlyEnabledProducts, value))
                {
                    View.Refresh();
                }
            }
        }

        public WsusUpdateModification Modification
        {
            get => _modification;
            set
            {
                if (SetProperty(ref _modification, value))
                {
                    RaisePropertyChanged(nameof(ModificationSummary));
                }
            }
        }

        public string ModificationSummary =>
            $"{Modification} {SelectedUpdates.Count} update{(SelectedUpdates.Count == 1 ? string.Empty : "s")}:{Environment.NewLine}"
            + string.Join(Environment.NewLine, SelectedUpdates.Select(u => "  " + u.Title));

        /// <summary>What the last Finish did.</summary>
        public string ResultText
        {
            get => _resultText;
            private set => SetProperty(ref _resultText, value);
        }

        public ICommand NextCommand { get; }
        public ICommand BackCommand { get; }
        public ICommand FinishCommand { get; }
        public ICommand CancelCommand { get; }
        public ICommand SelectAllUpdatesCommand { get; }
        public ICommand ClearUpdatesCommand { get; }

        /// <summary>Whether an update passes the wizard's filters.</summary>
        public bool Matches(UpdateItemWrapper update)
        {
            if (ShowOnlyEnabledProducts && !_enabledProductNames.Contains(update.Product))
            {
                return false;
            }

            return string.IsNullOrWhiteSpace(UpdateFilter)
                || (update.Title ?? string.Empty).IndexOf(UpdateFilter, StringComparison.OrdinalIgnoreCase) >= 0
                || (update.Vendor ?? string.Empty).IndexOf(UpdateFilter, StringComparison.OrdinalIgnoreCase) >= 0
                || (update.Product ?? string.Empty).IndexOf(UpdateFilter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        /// <summary>Reads the updates published to WSUS.</summary>
        public override async Task LoadAsync()
        {
            IsLoading = true;
            try
            {
                List<WsusUpdateDto> updates = await ExecuteConfigApiCallAsync(() => _wsusService.GetAllLocallyPublishedUpdates(),
                    "reading the updates published to WSUS", "WSUS Update Manager").ConfigureAwait(true) ?? new List<WsusUpdateDto>();
                foreach (UpdateItemWrapper item in AvailableUpdates)
                {
                    item.PropertyChanged -= Item_PropertyChanged;
                }

                AvailableUpdates.Clear();
                foreach (WsusUpdateDto update in updates)
                {
                    var item = new UpdateItemWrapper(update);
                    item.PropertyChanged += Item_PropertyChanged;
                    AvailableUpdates.Add(item);
                }
            }
            finally
            {
                IsLoading = false;
                RaiseStepProperties();
            }
        }

        /// <summary>Applies the modification to each selected update; an update that fails is reported and the rest go on.</summary>
        public async Task FinishAsync()
        {
            List<UpdateItemWrapper> selected = SelectedUpdates;
            if (Modification == WsusUpdateModification.Extract)
            {
                _subFormFactory?.CreateWsusExtractUpdateView(selected, _wsusService).ShowDialog();
                return;
            }

            if (Modification == WsusUpdateModification.Delete && MessageDialogService != null
                && MessageDialogService.ShowQuestion($"Delete {selected.Count} update(s) from WSUS? This can't be undone.", WizardTitle, MessageDialogButton.YesNo) != MessageDialogResult.Yes)
            {
                return;
            }

            IsLoading = true;
            RaiseStepProperties();
            var failures = new List<string>();
            try
            {
                foreach (UpdateItemWrapper item in selected)
                {
                    try
                    {
                        await ApplyAsync(item.Update).ConfigureAwait(true);
                    }
                    catch (Exception ex)
                    {
                        _uiLogger?.LogException($"while applying {Modification} to {item.Title}", ex);
                        failures.Add(item.Title + ": " + ex.GetBaseException().Message);
                    }
                }
            }
            finally
            {
                IsLoading = false;
            }

            ResultText = failures.Count == 0
                ? $"{Modification} applied to {selected.Count} update(s)."
                : $"{Modification} applied to {selected.Count - failures.Count} of {selected.Count} update(s). Failed:{Environment.NewLine}{string.Join(Environment.NewLine, failures)}";
            if (failures.Count == 0)
            {
                MessageDialogService?.ShowInformation(ResultText, WizardTitle, MessageDialogButton.OK);
            }
            else
            {
                MessageDialogService?.ShowWarning(ResultText, WizardTitle, MessageDialogButton.OK);
            }

            await LoadAsync().ConfigureAwait(true);
            CurrentStep = SelectUpdatesStep;
        }

        private Task ApplyAsync(WsusUpdateDto update)
        {
            switch (Modification)
            {
                case WsusUpdateModification.Decline:
                    return _wsusService.DeclineUpdates(update);
                case WsusUpdateModification.Undecline:
                    return _wsusService.UndeclineUpdates(update);
                case WsusUpdateModification.Hide:
                    return _wsusService.ChangeUpdateVisibility(update, WsusUpdateVisibilityLevel.Hide);
                case WsusUpdateModification.Show:
                    return _wsusService.ChangeUpdateVisibility(update, WsusUpdateVisibilityLevel.Show);
                case WsusUpdateModification.Resign:
                    return _wsusService.ReSignUpdates(update);
                case WsusUpdateModification.Delete:
                    return _wsusService.DeleteUpdates(update);
                default:
                    return Task.CompletedTask;
            }
        }

        private bool CanGoNext()
        {
            if (IsLoading || CurrentStep >= SummaryStep)
            {
                return false;
            }

            return CurrentStep != SelectUpdatesStep || AvailableUpdates.Any(u => u.IsSelected);
        }

        private void SetSelection(IEnumerable<UpdateItemWrapper> items, bool selected)
        {
            foreach (UpdateItemWrapper item in items.ToList())
            {
                item.IsSelected = selected;
            }
        }

        private void Item_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName == nameof(UpdateItemWrapper.IsSelected))
            {
                RaisePropertyChanged(nameof(SelectedUpdates));
                RaisePropertyChanged(nameof(ModificationSummary));
                UpdateCommandStates(NextCommand, FinishCommand);
            }
        }

        private void RaiseStepProperties()
        {
            RaisePropertyChanged(nameof(CurrentStepTitle));
            RaisePropertyChanged(nameof(CurrentStepDescription));
            RaisePropertyChanged(nameof(StepProgress));
            RaisePropertyChanged(nameof(ModificationSummary));
            UpdateCommandStates(NextCommand, BackCommand, FinishCommand);
        }
    }
}
