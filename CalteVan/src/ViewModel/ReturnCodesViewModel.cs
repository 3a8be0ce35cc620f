/*
 * Edits a product's return codes as a list of wrappers in a dialog. The list starts from codes the
 * customer already set or, if there are none, from a baseline chosen from product-defined, catalog
 * or standard codes. Collection and wrapper events keep each wrapper's ManagedReturnCodes snapshot
 * and IsCustomerDefined flag current and rerun validation, and the validation results feed the
 * enabled state of OK and Add. Catalog codes can arrive after construction: the caller calls
 * BeginCatalogReturnCodesLoad, then either ApplyCatalogReturnCodes or
 * MarkCatalogReturnCodesUnavailable, and editing stays disabled while loading or after a failure.
 */
using PelbeFen;
using TordeNia;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    public class ReturnCodesViewModel : ViewModelBase
    {
        private ObservableCollection<ReturnCodeWrapper> _returnCodes;
        /// <summary>
        /// Codes the customer has already set. When this list is non-empty it is shown instead of
        /// the baseline.
        /// </summary>
        private readonly List<ReturnCodeEntry> _customerDefinedReturnCodes;
        private readonly List<ReturnCodeEntry> _velverenDefinedReturnCodes;
        /// <summary>
        /// The last-resort baseline, used only when neither the product nor the catalog supplies
        /// any codes.
        /// </summary>
        private readonly List<ReturnCodeEntry> _standardReturnCodes = new List<ReturnCodeEntry>
        {
            new ReturnCodeEntry(0, ReturnCodeType.Success),
            new ReturnCodeEntry(1707, ReturnCodeType.Success),
            new ReturnCodeEntry(3010, ReturnCodeType.SoftReboot),
            new ReturnCodeEntry(1641, ReturnCodeType.HardReboot),
            new ReturnCodeEntry(1618, ReturnCodeType.Retry)
        };
        /// <summary>
        /// Lookup sets keyed on the (Code, Type) pair. A code counts as known only if both parts
        /// match, so (3010, Success) is not standard even though 3010 appears here as SoftReboot.
        /// </summary>
        private HashSet<(int?, ReturnCodeType)> _standardReturnCodesSet;
        private HashSet<(int?, ReturnCodeType)> _velverenDefinedReturnCodesSet;
        private List<ReturnCodeEntry> _catalogReturnCodes = new();
        private HashSet<(int?, ReturnCodeType)> _catalogReturnCodesSet = new();
        private bool _isLoadingCatalogReturnCodes;
        private bool _hasCatalogReturnCodesError;
        private bool _isValidating;

        public const string CatalogReturnCodesLoadingMessage = "Loading the default return codes from the catalog...";
        public const string CatalogReturnCodesErrorMessage = "The default return codes could not be loaded from the catalog, so return codes cannot be changed right now. Close this window and try again once package data has finished loading.";

        public override string FeatureUsageKey => "ReturnCodes";

        public ReturnCodesViewModel(Product product, AlroRex.UI.Services.IValidationService validationService = null, List<ReturnCodeEntry> resolvedReturnCodes = null, List<ReturnCodeEntry> catalogReturnCodes = null) : base()
        {
            // The resolvedReturnCodes argument, when given, takes the place of the product's
            // right-click return codes.
            _customerDefinedReturnCodes = resolvedReturnCodes ?? product.RightClickOptions.ReturnCodes;
            _velverenDefinedReturnCodes = product.ReturnCodes;
            // The catalog and standard sets are built before InitializeReturnCodes, because
            // UpdateManagedReturnCodes reads them while the first wrappers are added.
            SetCatalogReturnCodes(catalogReturnCodes);
            _standardReturnCodesSet = new HashSet<(int?, ReturnCodeType)>(_standardReturnCodes.Select(x => (x.Code, x.Type)));
            _velverenDefinedReturnCodesSet = new HashSet<(int?, ReturnCodeType)>((_velverenDefinedReturnCodes ?? Enumerable.Empty<ReturnCodeEntry>()).Select(x => (x.Code, x.Type)));
            // ValidationService is set before the wrappers are created, because ProcessReturnCode
            // copies it into each one.
            ValidationService = validationService;
            ReturnCodes = new ObservableCollection<ReturnCodeWrapper>();
            // The handler is subscribed before any wrapper is added, so every initial wrapper gets
            // its PropertyChanged and ErrorsChanged handlers.
            ReturnCodes.CollectionChanged += ReturnCodes_CollectionChanged;
            InitializeReturnCodes();
            InitializeCommands();
        }

        public ObservableCollection<ReturnCodeWrapper> ReturnCodes
        {
            get => _returnCodes;
            set => SetProperty(ref _returnCodes, value);
        }

        public bool HasReturnCodeOverrides
        {
            get
            {
                // Compares the current list with whatever baseline applies right now, ignoring
                // order. For example, with the five standard codes as the baseline, the same five
                // pairs give false, while replacing (3010, SoftReboot) with (3010, Retry) gives
                // true.
                var baselineReturnCodes = GetBaselineReturnCodes();
                var baselineReturnCodesSet = new HashSet<(int?, ReturnCodeType)>(baselineReturnCodes.Select(x => (x.Code, x.Type)));

                return ReturnCodes.Count != baselineReturnCodes.Count ||
                    ReturnCodes.Any(returnCode => !baselineReturnCodesSet.Contains((returnCode.Code, returnCode.Type)));
            }
        }

        public bool IsLoadingCatalogReturnCodes
        {
            get => _isLoadingCatalogReturnCodes;
            private set
            {
                // SetProperty reports whether the value actually changed, so dependent state
                // refreshes only on a real change.
                if (SetProperty(ref _isLoadingCatalogReturnCodes, value))
                {
                    OnCatalogReturnCodesStateChanged();
                }
            }
        }

        public bool HasCatalogReturnCodesError
        {
            get => _hasCatalogReturnCodesError;
            private set
            {
                if (SetProperty(ref _hasCatalogReturnCodesError, value))
                {
                    OnCatalogReturnCodesStateChanged();
                }
            }
        }

        public bool CanEditReturnCodes => !IsLoadingCatalogReturnCodes && !HasCatalogReturnCodesError;

        private void OnCatalogReturnCodesStateChanged()
        {
            RaisePropertyChanged(nameof(CanEditReturnCodes));
            // CanOk and CanAdd both depend on CanEditReturnCodes, so their enabled state has to be
            // re-queried whenever the loading or error state changes.
            UpdateCommandStates(OkCommand, AddCommand);
        }

        /// <summary>
        /// The category string must match the one RevalidateAllWrappers writes and clears.
        /// </summary>
        public bool HasReturnCodeValidationErrors =>
            _validationErrors.Any(e => e.Category == "Return Code Settings");

        public string ReturnCodeValidationErrors => GetValidationErrorsByCategory("Return Code Settings");

        public override string ValidationErrorSummary
        {
            get
            {
                if (_validationErrors.Count == 0)
                {
                    return "All return codes are configured correctly";
                }
                return BuildValidationErrorSummary();
            }
        }

        protected override void OnValidationErrorsChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            base.OnValidationErrorsChanged(sender, e);
            // New or removed errors change the result of CanOk and CanAdd.
            UpdateCommandStates(OkCommand, AddCommand);
        }

        public ICommand AddCommand { get; private set; }
        public ICommand RemoveCommand { get; private set; }
        public ICommand ResetCommand { get; private set; }
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }

        private void InitializeCommands()
        {
            AddCommand = new DelegateCommand(OnAdd, CanAdd);
            // Remove and Reset have no CanExecute; their handlers check CanEditReturnCodes
            // themselves, and Reset ignores the wrapper it is given.
            RemoveCommand = new DelegateCommand<ReturnCodeWrapper>(OnRemove);
            ResetCommand = new DelegateCommand<ReturnCodeWrapper>(OnReset);
            OkCommand = new DelegateCommand(() => DialogResult = true, CanOk);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        private void ReturnCodes_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            if (e.Action == NotifyCollectionChangedAction.Add)
            {
                foreach (ReturnCodeWrapper item in e.NewItems)
                {
                    item.PropertyChanged += ReturnCodeWrapper_PropertyChanged;
                    item.ErrorsChanged += ReturnCodeWrapper_ErrorsChanged;
                }
            }
            else if (e.Action == NotifyCollectionChangedAction.Remove)
            {
                foreach (ReturnCodeWrapper item in e.OldItems)
                {
                    item.PropertyChanged -= ReturnCodeWrapper_PropertyChanged;
                    item.ErrorsChanged -= ReturnCodeWrapper_ErrorsChanged;
                }
            }

            // Update managed return codes whenever collection changes
            UpdateManagedReturnCodes();

            // Skips validation for changes raised while the managed-code snapshot is being
            // rebuilt.
            if (!_isUpdatingManagedReturnCodes)
            {
                // Re-validate all return codes since any change can affect uniqueness
                ValidateAllReturnCodes();
            }
        }

        /// <summary>
        /// Only changes to the code or type affect uniqueness and IsCustomerDefined, and the
        /// _isValidating check stops Revalidate from triggering itself through this handler.
        /// </summary>
        private void ReturnCodeWrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only re-validate if uniqueness-related properties changed and we're not already validating
            if ((e.PropertyName == nameof(ReturnCodeWrapper.Code) ||
                 e.PropertyName == nameof(ReturnCodeWrapper.CodeText) ||
                 e.PropertyName == nameof(ReturnCodeWrapper.Type)) && !_isValidating)
            {
                UpdateManagedReturnCodes();
                RevalidateAllWrappers();
            }
        }

        private void ReturnCodeWrapper_ErrorsChanged(object sender, DataErrorsChangedEventArgs e)
        {
            // A wrapper's own error state feeds CanOk and CanAdd, so command states are refreshed
            // on every change to it.
            UpdateCommandStates(OkCommand, AddCommand);
        }

        // Refresh the per-wrapper error indicators after validation state changes.
        //
        // _isValidating guards against re-entrancy from PropertyChanged/ErrorsChanged firing during validation.
        private void RevalidateAllWrappers()
        {
            if (_isValidating)
            {
                return;
            }

            _isValidating = true;

            try
            {
                // Clearing the whole category first removes errors that belonged to wrappers that
                // have since been fixed or removed; only the current wrappers add errors back.
                ClearValidationErrorsByCategory("Return Code Settings");

                for (int i = 0; i < ReturnCodes.Count; i++)
                {
                    var returnCode = ReturnCodes[i];
                    // The label is one-based and the id zero-based, so the third wrapper gives
                    // "Return Code #3" and "ReturnCode_2_Code". Ids follow position and are
                    // rebuilt on every pass.
                    string context = $"Return Code #{i + 1}";
                    string itemId = $"ReturnCode_{i}";

                    // Callers refresh ManagedReturnCodes before reaching this point, so each
                    // wrapper revalidates against the current set of codes.
                    returnCode.Revalidate();

                    // Surface a validation error for this wrapper if its Code property has errors.
                    if (returnCode.GetErrors(nameof(ReturnCodeWrapper.Code)) is IEnumerable<string> codeErrors
                        && codeErrors.Any())
                    {
                        // Only the first Code error of each wrapper is copied into the aggregated
                        // list.
                        string error = codeErrors.First();
                        ValidateAndUpdateError("Return Code Settings", context,
                            $"{itemId}_Code", "Return Code", error, ValidationSeverity.Error);
                    }
                }

                // These properties are computed from _validationErrors, so they have to be
                // announced by hand after it changes.
                RaisePropertyChanged(nameof(HasReturnCodeValidationErrors));
                RaisePropertyChanged(nameof(ReturnCodeValidationErrors));
                RaisePropertyChanged(nameof(HasAnyValidationErrors));
                RaisePropertyChanged(nameof(ValidationErrorSummary));
                UpdateCommandStates(OkCommand, AddCommand);
            }
            finally
            {
                _isValidating = false;
            }
        }

        private void ValidateAllReturnCodes()
        {
            if (_isValidating)
            {
                return;
            }

            UpdateManagedReturnCodes();
            RevalidateAllWrappers();
        }

        private void ClearValidationErrorsByCategory(string category)
        {
            // Matching errors are copied with ToList before removal so the collection is not
            // changed while it is being enumerated.
            var toRemove = _validationErrors.Where(e => e.Category == category).ToList();
            foreach (var item in toRemove)
            {
                _validationErrors.Remove(item);
            }
        }

        private bool _isUpdatingManagedReturnCodes = false;

        private void UpdateManagedReturnCodes()
        {
            if (_isUpdatingManagedReturnCodes) return;
            _isUpdatingManagedReturnCodes = true;

            // Snapshot all codes so each wrapper can check uniqueness against the others.
            var allCodes = ReturnCodes.Select(x => x.Code).ToList();
            (int?, ReturnCodeType) key(ReturnCodeWrapper wrapper) => (wrapper.Code, wrapper.Type);

            foreach (var wrapper in ReturnCodes)
            {
                // A wrapper's list is rewritten only when it differs, so unchanged lists are left
                // alone.
                if (!wrapper.ManagedReturnCodes.SequenceEqual(allCodes))
                {
                    wrapper.ManagedReturnCodes.Clear();
                    wrapper.ManagedReturnCodes.AddRange(allCodes);
                }

                var wrapperKey = key(wrapper);
                bool isProductionSemanticsStandard = _standardReturnCodesSet.Contains(wrapperKey);
                bool isProductionVelverenDefined = _velverenDefinedReturnCodesSet.Contains(wrapperKey) ||
                    _catalogReturnCodesSet.Contains(wrapperKey);
                // A pair that is in neither the standard set nor the product or catalog sets is
                // marked customer-defined. For example, (1618, Retry) gives false, while (1618,
                // Success) or a new (null, Success) row gives true.
                wrapper.IsCustomerDefined = !isProductionSemanticsStandard && !isProductionVelverenDefined;
            }

            _isUpdatingManagedReturnCodes = false;
        }

        private void ProcessReturnCode(ReturnCodeEntry returnCode)
        {
            // The wrapper receives the result of Clone rather than the entry itself, and the cast
            // is what makes the Model Clone available.
            var wrapper = new ReturnCodeWrapper(((Model<ReturnCodeEntry>)returnCode).Clone());
            wrapper.ValidationService = this.ValidationService;
            ReturnCodes.Add(wrapper);
        }

        private void InitializeReturnCodes()
        {
            ReturnCodes.Clear();

            // Customer-set codes take priority; only an empty customer list falls back to the
            // baseline.
            var returnCodesToShow = _customerDefinedReturnCodes.Any()
                ? _customerDefinedReturnCodes
                : GetBaselineReturnCodes();

            foreach (var returnCode in returnCodesToShow)
            {
                ProcessReturnCode(returnCode);
            }

            ValidateAllReturnCodes();
        }

        // Product-defined codes win over catalog codes, which win over the standard fallback.
        private List<ReturnCodeEntry> GetBaselineReturnCodes()
        {
            // A null or empty product list falls through to the catalog.
            if (_velverenDefinedReturnCodes != null && _velverenDefinedReturnCodes.Any())
            {
                return _velverenDefinedReturnCodes;
            }

            if (_catalogReturnCodes.Any())
            {
                return _catalogReturnCodes;
            }

            return _standardReturnCodes;
        }

        private void SetCatalogReturnCodes(IEnumerable<ReturnCodeEntry> catalogReturnCodes)
        {
            // Null input becomes an empty list and null entries are dropped, so the set never
            // holds a pair taken from a null entry.
            _catalogReturnCodes = catalogReturnCodes?.Where(rc => rc != null).ToList() ?? new List<ReturnCodeEntry>();
            _catalogReturnCodesSet = new HashSet<(int?, ReturnCodeType)>(_catalogReturnCodes.Select(x => (x.Code, x.Type)));
        }

        public void ApplyCatalogReturnCodes(IEnumerable<ReturnCodeEntry> catalogReturnCodes)
        {
            // The old baseline and the "still showing defaults" check are taken before the catalog
            // changes, because both depend on the current catalog list.
            var oldBaselineReturnCodes = GetBaselineReturnCodes();
            bool isDefaultViewContent = !_customerDefinedReturnCodes.Any() && !HasReturnCodeOverrides;
            SetCatalogReturnCodes(catalogReturnCodes);

            var newBaselineReturnCodes = GetBaselineReturnCodes();
            // The comparison is by reference, which tells which list GetBaselineReturnCodes
            // returned. With no product codes and an empty catalog, the standard list is the
            // baseline; once catalog codes arrive, the new catalog list is returned instead and an
            // untouched view is rebuilt. If product codes exist, the same product list comes back
            // and nothing is rebuilt.
            if (isDefaultViewContent && !ReferenceEquals(oldBaselineReturnCodes, newBaselineReturnCodes))
            {
                InitializeReturnCodes();
            }
            else
            {
                // Edited or customer lists are kept as they are; only the snapshots and the
                // IsCustomerDefined flags are refreshed against the new catalog set.
                UpdateManagedReturnCodes();
            }

            RaisePropertyChanged(nameof(HasReturnCodeOverrides));
            // Each setter refreshes CanEditReturnCodes and the commands, so editing becomes
            // possible once both flags are false.
            HasCatalogReturnCodesError = false;
            IsLoadingCatalogReturnCodes = false;
        }

        public void BeginCatalogReturnCodesLoad()
        {
            IsLoadingCatalogReturnCodes = true;
        }

        public void MarkCatalogReturnCodesUnavailable()
        {
            // The error flag is set before loading is cleared, so CanEditReturnCodes never turns
            // true in between.
            HasCatalogReturnCodesError = true;
            IsLoadingCatalogReturnCodes = false;
        }

        private void AddDefaultReturnCodes()
        {
            // Reset always uses the baseline, never the customer's earlier codes.
            foreach (ReturnCodeEntry returnCode in GetBaselineReturnCodes())
            {
                ProcessReturnCode(returnCode);
            }
        }

        /// <summary>
        /// Adding is blocked while editing is disabled or while any aggregated or per-wrapper error
        /// exists.
        /// </summary>
        private bool CanAdd() =>
            CanEditReturnCodes &&
            !HasAnyValidationErrors &&
            !ReturnCodes.Any(rc => rc.HasErrors);

        private void OnAdd() => ProcessReturnCode(new ReturnCodeEntry(null, ReturnCodeType.Success, true));

        private void OnRemove(ReturnCodeWrapper item)
        {
            if (item != null && CanEditReturnCodes)
            {
                // Removing a wrapper raises CollectionChanged, which unhooks its handlers and
                // revalidates the rows that remain.
                ReturnCodes.Remove(item);
            }
        }

        private void OnReset(ReturnCodeWrapper wrapper)
        {
            if (!CanEditReturnCodes)
            {
                return;
            }

            // Clearing and re-adding each raise CollectionChanged, so validation reruns as the
            // baseline rows are added.
            ReturnCodes.Clear();
            AddDefaultReturnCodes();
        }

        private bool CanOk()
        {
            if (!CanEditReturnCodes)
            {
                return false;
            }

            // An empty list can never be confirmed.
            if (!ReturnCodes.Any())
            {
                return false;
            }

            if (HasAnyValidationErrors)
            {
                return false;
            }

            // Per-wrapper HasErrors covers required-field and uniqueness checks.
            if (ReturnCodes.Any(rc => rc.HasErrors))
            {
                return false;
            }

            return true;
        }
    }
}
