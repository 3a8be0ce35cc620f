/*
 * Edits a product's list of return codes in a dialog, holding each entry as a ReturnCodeWrapper in
 * an ObservableCollection. The constructor builds lookup sets for the built-in standard codes and
 * the product's own codes, hooks the collection's change event, then loads the starting list and
 * creates the commands. An add, a removal, or an edit to a code or type goes through
 * UpdateManagedReturnCodes and then RevalidateAllWrappers. UpdateManagedReturnCodes gives every
 * wrapper the current list of codes and flags entries that are neither standard nor
 * product-defined. RevalidateAllWrappers rebuilds the "Return Code Settings" errors, and two flags
 * stop these steps from re-entering each other while they run.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.Linq;
using System.Windows.Input;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.UIResources;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel
{
    public class ReturnCodesViewModel : ViewModelBase
    {
        private ObservableCollection<ReturnCodeWrapper> _returnCodes;
        /// <summary>
        /// Starting list passed by the caller, or otherwise the product's right-click options; when
        /// non-empty it takes priority over the product's own codes.
        /// </summary>
        private readonly List<ReturnCodeEntry> _customerDefinedReturnCodes;
        private readonly List<ReturnCodeEntry> _velverenDefinedReturnCodes;
        /// <summary>
        /// Fallback list used when the product defines no codes; each number is paired with the
        /// result type shown.
        /// </summary>
        private readonly List<ReturnCodeEntry> _standardReturnCodes = new()
        {
            new ReturnCodeEntry(0, ReturnCodeType.Success, false),
            new ReturnCodeEntry(1707, ReturnCodeType.Success, false),
            new ReturnCodeEntry(3010, ReturnCodeType.SoftReboot, false),
            new ReturnCodeEntry(1641, ReturnCodeType.HardReboot, false),
            new ReturnCodeEntry(1618, ReturnCodeType.Retry, false)
        };

        /// <summary>
        /// Keys combine code and type, so an entry counts as standard or product-defined only when
        /// both match: (3010, Success) is not in the standard set, because 3010 is listed there as
        /// SoftReboot.
        /// </summary>
        private HashSet<(int? Code, ReturnCodeType Type)> _standardReturnCodesSet;
        private HashSet<(int? Code, ReturnCodeType Type)> _velverenDefinedReturnCodesSet;
        /// <summary>
        /// Re-entry guards: the first covers UpdateManagedReturnCodes and the second covers
        /// RevalidateAllWrappers.
        /// </summary>
        private bool _isUpdatingManagedReturnCodes = false;
        private bool _isValidating = false;

        public override string FeatureUsageKey => "ReturnCodes";

        public ReturnCodesViewModel(
            Product product,
            IValidationService validationService = null,
            List<ReturnCodeEntry> resolvedReturnCodes = null
        )
            : base()
        {
            _customerDefinedReturnCodes = resolvedReturnCodes ?? product.RightClickOptions.ReturnCodes;
            _velverenDefinedReturnCodes = product.ReturnCodes ?? new List<ReturnCodeEntry>();

            _standardReturnCodesSet = new HashSet<(int?, ReturnCodeType)>(
                _standardReturnCodes.Select(x => (x.Code, x.Type)));
            _velverenDefinedReturnCodesSet = new HashSet<(int?, ReturnCodeType)>(
                _velverenDefinedReturnCodes.Select(x => (x.Code, x.Type)));

            ValidationService = validationService;

            // The handler is attached before InitializeReturnCodes runs, so each starting entry
            // has its wrapper events hooked as it is added.
            ReturnCodes = new ObservableCollection<ReturnCodeWrapper>();
            ReturnCodes.CollectionChanged += ReturnCodes_CollectionChanged;

            InitializeReturnCodes();
            InitializeCommands();
        }

        public ObservableCollection<ReturnCodeWrapper> ReturnCodes
        {
            get => _returnCodes;
            set => SetProperty(ref _returnCodes, value);
        }

        /// <summary>
        /// True when the edited list differs from the baseline, which is the product's codes if it
        /// has any and the standard list otherwise. A different count is enough; if the counts
        /// match, each edited (code, type) pair must be in the baseline set. With no product codes,
        /// the five standard entries left unchanged give false, and adding a sixth gives true.
        /// </summary>
        public bool HasReturnCodeOverrides
        {
            get
            {
                var baselineReturnCodes = _velverenDefinedReturnCodes.Any()
                    ? _velverenDefinedReturnCodes
                    : _standardReturnCodes;

                var baselineReturnCodesSet = _velverenDefinedReturnCodes.Any()
                    ? _velverenDefinedReturnCodesSet
                    : _standardReturnCodesSet;

                return ReturnCodes.Count != baselineReturnCodes.Count
                || ReturnCodes.Any(returnCode
                    => !baselineReturnCodesSet.Contains((returnCode.Code, returnCode.Type)));
            }
        }

        public bool HasReturnCodeValidationErrors =>
            _validationErrors.Any(e =>
                e.Category == "Return Code Settings"
            );

        public string ReturnCodeValidationErrors =>
            GetValidationErrorsByCategory("Return Code Settings");

        public override string ValidationErrorSummary
        {
            get
            {
                if (_validationErrors.Count == 0)
                    return "All return codes are configured correctly";

                return BuildValidationErrorSummary();
            }
        }

        protected override void OnValidationErrorsChanged(
            object sender,
            NotifyCollectionChangedEventArgs e
        )
        {
            base.OnValidationErrorsChanged(sender, e);
            // Any change to the error collection rechecks whether OK and Add are enabled.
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
            RemoveCommand = new DelegateCommand<ReturnCodeWrapper>(OnRemove);
            ResetCommand = new DelegateCommand<ReturnCodeWrapper>(OnReset);
            OkCommand = new DelegateCommand(() => DialogResult = true, CanOk);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
        }

        private void ReturnCodes_CollectionChanged(
            object sender,
            NotifyCollectionChangedEventArgs e
        )
        {
            // Wrapper events are subscribed on Add and unsubscribed on Remove, so each wrapper in
            // the list reports its edits and error changes back here.
            if (e.Action == NotifyCollectionChangedAction.Add)
            {
                foreach (ReturnCodeWrapper returnCode in e.NewItems)
                {
                    returnCode.PropertyChanged += ReturnCodeWrapper_PropertyChanged;
                    returnCode.ErrorsChanged += ReturnCodeWrapper_ErrorsChanged;
                }
            }
            else if (e.Action == NotifyCollectionChangedAction.Remove)
            {
                foreach (ReturnCodeWrapper returnCode in e.OldItems)
                {
                    returnCode.PropertyChanged -= ReturnCodeWrapper_PropertyChanged;
                    returnCode.ErrorsChanged -= ReturnCodeWrapper_ErrorsChanged;
                }
            }

            // After any change, the shared code list and the customer-defined flags are refreshed.
            // Validation is skipped only if this handler fires while an update is already running.
            UpdateManagedReturnCodes();
            if (!_isUpdatingManagedReturnCodes)
            {
                ValidateAllReturnCodes();
            }
        }

        private void ReturnCodeWrapper_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only code or type edits affect the shared code list and customer-defined status, so
            // other property changes are ignored. The _isValidating check stops changes raised
            // during Revalidate from starting another pass.
            if (e.PropertyName is nameof(ReturnCodeWrapper.Code)
                or nameof(ReturnCodeWrapper.CodeText)
                or nameof(ReturnCodeWrapper.Type))
            {
                if (!_isValidating)
                {
                    UpdateManagedReturnCodes();
                    RevalidateAllWrappers();
                }
            }
        }

        private void ReturnCodeWrapper_ErrorsChanged(object sender, DataErrorsChangedEventArgs e)
        {
            // Per-wrapper error changes only affect command state; the summary errors are rebuilt
            // in RevalidateAllWrappers.
            UpdateCommandStates(OkCommand, AddCommand);
        }

        private void RevalidateAllWrappers()
        {
            if (_isValidating) return;
            _isValidating = true;

            try
            {
                // Errors in this category are cleared and rebuilt on every pass, so an entry that
                // has been corrected loses its old message.
                ClearValidationErrorsByCategory("Return Code Settings");

                for (int i = 0; i < ReturnCodes.Count; i++)
                {
                    var wrapper = ReturnCodes[i];
                    // Display names count from 1 and ids from 0, so the third row gives "Return
                    // Code #3" and "ReturnCode_2_Code".
                    string itemName = $"Return Code #{i + 1}";
                    string itemId = $"ReturnCode_{i}";

                    wrapper.Revalidate();

                    // Only the first error on each wrapper's Code property is copied into the
                    // summary.
                    var errors = wrapper.GetErrors(nameof(ReturnCodeWrapper.Code)) as IEnumerable<string>;
                    if (errors != null && errors.Any())
                    {
                        string errorMsg = errors.First();
                        ValidateAndUpdateError(
                            "Return Code Settings",
                            itemName,
                            itemId + "_Code",
                            "Return Code",
                            errorMsg,
                            ValidationSeverity.Error
                        );
                    }
                }

                // These computed properties come from _validationErrors and have no setters, so
                // their change notifications are raised explicitly here.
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
            if (_isValidating) return;
            UpdateManagedReturnCodes();
            RevalidateAllWrappers();
        }

        private void ClearValidationErrorsByCategory(string category)
        {
            var errorsToRemove = _validationErrors.Where(e =>
                e.Category == category
            ).ToList();

            foreach (var error in errorsToRemove)
            {
                _validationErrors.Remove(error);
            }
        }

        private void UpdateManagedReturnCodes()
        {
            if (_isUpdatingManagedReturnCodes)
                return;

            _isUpdatingManagedReturnCodes = true;

            // Snapshot of every code in list order, null codes included. A wrapper's
            // ManagedReturnCodes is replaced only when its contents differ from this snapshot.
            List<int?> returnCodes = ReturnCodes.Select(x => x.Code).ToList();

            foreach (var returnCode in ReturnCodes)
            {
                if (!returnCode.ManagedReturnCodes.SequenceEqual(returnCodes))
                {
                    returnCode.ManagedReturnCodes.Clear();
                    returnCode.ManagedReturnCodes.AddRange(returnCodes);
                }

                var key = (returnCode.Code, returnCode.Type);
                bool isStandard = _standardReturnCodesSet.Contains(key);
                bool isVelverenDefined = _velverenDefinedReturnCodesSet.Contains(key);

                // An entry is customer-defined when its (code, type) pair is in neither the
                // standard set nor the product-defined set.
                returnCode.IsCustomerDefined = !isStandard && !isVelverenDefined;
            }

            _isUpdatingManagedReturnCodes = false;
        }

        private void ProcessReturnCode(ReturnCodeEntry returnCode)
        {
            // The validation service is assigned before the wrapper is added, because adding it
            // fires the collection handler and a validation pass.
            var returnCodeWrapper = new ReturnCodeWrapper(returnCode.Clone());
            returnCodeWrapper.ValidationService = ValidationService;
            ReturnCodes.Add(returnCodeWrapper);
        }

        private void InitializeReturnCodes()
        {
            ReturnCodes.Clear();
            // The starting list comes from the customer-defined codes first, then the
            // product-defined codes, then the standard defaults.
            if (!_customerDefinedReturnCodes.Any() && !_velverenDefinedReturnCodes.Any())
            {
                AddDefaultReturnCodes();
            }
            else
            {
                var returnCodes = _customerDefinedReturnCodes.Any()
                    ? _customerDefinedReturnCodes
                    : _velverenDefinedReturnCodes;

                foreach (var returnCode in returnCodes)
                {
                    ProcessReturnCode(returnCode);
                }
            }

            // Runs one more update and validation pass over the completed list.
            ValidateAllReturnCodes();
        }

        private void AddDefaultReturnCodes()
        {
            foreach (var returnCode in _standardReturnCodes)
            {
                ProcessReturnCode(returnCode);
            }
        }

        private bool CanAdd()
        {
            // Adding is allowed only while there are no summary errors and no wrapper reports
            // errors.
            if (!HasAnyValidationErrors)
            {
                return !ReturnCodes.Any(rc => rc.HasErrors);
            }
            return false;
        }

        private void OnAdd()
        {
            // A new entry starts with no code and the Success type.
            ProcessReturnCode(new ReturnCodeEntry(null, ReturnCodeType.Success, true));
        }

        private void OnRemove(ReturnCodeWrapper item)
        {
            if (item is not null)
            {
                ReturnCodes.Remove(item);
            }
        }

        private void OnReset(ReturnCodeWrapper wrapper)
        {
            // Reset throws away all edits and reloads the product's codes, or the standard
            // defaults when the product has none; customer-defined codes are not restored.
            ReturnCodes.Clear();

            if (_velverenDefinedReturnCodes is null || !_velverenDefinedReturnCodes.Any())
            {
                AddDefaultReturnCodes();
                return;
            }

            foreach (var returnCode in _velverenDefinedReturnCodes)
            {
                ProcessReturnCode(returnCode);
            }
        }

        private bool CanOk()
        {
            // OK needs at least one code, no summary errors and no wrapper errors.
            if (!ReturnCodes.Any())
                return false;

            if (HasAnyValidationErrors)
                return false;

            if (ReturnCodes.Any(rc => rc.HasErrors))
                return false;

            return true;
        }
    }
}
