using System;
using System.Collections;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Net;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Input;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.View.Intune.AssignmentManager;
using CalteVan.Wrapper;
using CalteVan.Wrapper.Intune;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    /// <summary>
    /// ViewModel for managing Intune app assignments
    /// </summary>
    public class ManageAssignmentsViewModel : ViewModelBase
    {
        #region Private Variables
        private ObservableCollection<MobileAppAssignmentWrapper> _availableAssignments;
        private ObservableCollection<MobileAppAssignmentWrapper> _requiredAssignments;
        private ObservableCollection<MobileAppAssignmentWrapper> _uninstallAssignments;
        private MobileAppAssignmentWrapper _selectedAvailableAssignment;
        private MobileAppAssignmentWrapper _selectedRequiredAssignment;
        private MobileAppAssignmentWrapper _selectedUninstallAssignment;
        private IList _selectedAvailableAssignments;
        private IList _selectedRequiredAssignments;
        private IList _selectedUninstallAssignments;
        private bool _enforceIntuneAssignments;
        private bool _hideAvailableTab;
        private bool _hideAdditionalOptions;
        private bool _showAzureFilters;
        private bool _isTargetingUpdates;
        private bool _showDeliveryOptimizationPriority;
        private bool _fillAvailableSpace;
        private string _targetApplicationName;
        private readonly Tenant _tenant;
        private readonly IWebProxy _webProxy;
        private readonly mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime _installTimeManagementMethod;
        private readonly IIntuneClient _intuneClient;
        private readonly ISubFormFactory _subFormFactory;
        private readonly List<MobileAppAssignment> _assignments;
        #endregion

        #region Column Header Constants
        /// <summary>
        /// Exact header text for the Filter column in Required, Available, and Uninstall
        /// assignment grids. Matching uses the trimmed column header.
        /// </summary>
        public const string FilterColumnHeader = "Filter";

        /// <summary>
        /// Exact header text for the Available Time column in Required and Available
        /// assignment grids. Matching uses the trimmed column header.
        /// </summary>
        public const string AvailableTimeColumnHeader = "Available Time";

        /// <summary>
        /// Exact header text for the Deadline column in Required and Uninstall
        /// assignment grids. Matching uses the trimmed column header.
        /// </summary>
        public const string DeadlineColumnHeader = "Deadline";

        /// <summary>
        /// Exact header text for the Grace Period column in the Required assignment grid.
        /// Matching uses the trimmed column header.
        /// </summary>
        public const string GracePeriodColumnHeader = "Grace Period";
        #endregion

        #region Properties
        /// <summary>
        /// Feature usage key for analytics tracking
        /// </summary>
        public override string FeatureUsageKey => "IntuneAssignmentManager";

        /// <summary>
        /// Initializes a new instance of ManageAssignmentsViewModel
        /// </summary>
        /// <param name="tenant">The tenant information</param>
        /// <param name="installTimeManagementMethod">The install time management method</param>
        /// <param name="assignments">Existing assignments to load, empty if caller is creating assignments</param>
        /// <param name="webProxy">Web proxy for API calls</param>
        /// <param name="intuneClient">Intune Client to call intune endpoints</param>
        /// <param name="subFormFactory">Factory for creating sub-form views</param>
        /// <param name="target">Name of the application</param>
        /// <param name="enforceAssignments">Whether to enforce existing assignments</param>
        /// <param name="hideAvailableTab">Whether to hide the Available tab</param>
        /// <param name="hideAdditionalOptions">Whether to hide additional options</param>
        /// <param name="showAzureFilters">Whether to show Azure filters</param>
        /// <param name="isTargetingUpdates">Whether targeting updates instead of applications</param>
        /// <param name="showDeliveryOptimizationPriority">Whether to show delivery optimization priority</param>
        /// <param name="validationService">Service for validation operations - injected to avoid creating throwaway instances</param>
        /// <param name="messageDialogService">Service for showing message dialogs - injected to avoid creating throwaway instances</param>
        /// <param name="fillAvailableSpace">Whether the assignments view should fill vertical space</param>
        /// <param name="loggerFactory">Factory for creating loggers</param>
        public ManageAssignmentsViewModel(
            Tenant tenant,
            mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime installTimeManagementMethod,
            List<MobileAppAssignment> assignments,
            IWebProxy webProxy,
            IIntuneClient intuneClient,
            ISubFormFactory subFormFactory,
            string target,
            bool enforceAssignments = false,
            bool hideAvailableTab = false,
            bool hideAdditionalOptions = false,
            bool showAzureFilters = false,
            bool isTargetingUpdates = false,
            bool showDeliveryOptimizationPriority = false,
            IValidationService validationService = null,
            IMessageDialogService messageDialogService = null,
            bool fillAvailableSpace = false,
            AlroRex.Factories.ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _intuneClient = intuneClient;
            _subFormFactory = subFormFactory;
            _tenant = tenant;
            _installTimeManagementMethod = installTimeManagementMethod;
            _assignments = assignments;
            _webProxy = webProxy;
            this._targetApplicationName = target;
            this._enforceIntuneAssignments = enforceAssignments;
            this._hideAvailableTab = hideAvailableTab;
            this._hideAdditionalOptions = hideAdditionalOptions;
            this._showAzureFilters = showAzureFilters;
            this._isTargetingUpdates = isTargetingUpdates;
            this._showDeliveryOptimizationPriority = showDeliveryOptimizationPriority;
            this._fillAvailableSpace = fillAvailableSpace;

            // Set services provided by the caller (avoids duplicate instance creation)
            this.ValidationService = validationService;
            this.MessageDialogService = messageDialogService;

            // For updates the Available tab is always hidden, even if the caller passed
            // hideAvailableTab as false. Available intents are then dropped on load and leave the
            // saved collection empty for that intent.
            if (this._isTargetingUpdates)
            {
                _hideAvailableTab = true; // hide Available tab for updates by default
            }
            // Collections must exist before commands, because the CanExecute lambdas read the
            // selection lists.
            InitializeCollections();
            InitializeCommands();
        }

        /// <summary>
        /// Available assignments
        /// </summary>
        public ObservableCollection<MobileAppAssignmentWrapper> AvailableAssignments
        {
            get { return _availableAssignments; }
            set { SetProperty(ref _availableAssignments, value); }
        }

        /// <summary>
        /// Required assignments
        /// </summary>
        public ObservableCollection<MobileAppAssignmentWrapper> RequiredAssignments
        {
            get { return _requiredAssignments; }
            set { SetProperty(ref _requiredAssignments, value); }
        }

        /// <summary>
        /// Uninstall assignments
        /// </summary>
        public ObservableCollection<MobileAppAssignmentWrapper> UninstallAssignments
        {
            get { return _uninstallAssignments; }
            set { SetProperty(ref _uninstallAssignments, value); }
        }

        /// <summary>
        /// Selected available assignment
        /// </summary>
        public MobileAppAssignmentWrapper SelectedAvailableAssignment
        {
            get { return _selectedAvailableAssignment; }
            set
            {
                if (SetProperty(ref _selectedAvailableAssignment, value))
                {
                    (RemoveAvailableAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Gets a summary of all validation errors
        /// </summary>
        public override string ValidationErrorSummary
        {
            get
            {
                if (_validationErrors.Count == 0)
                    return "All assignments are configured correctly";

                return BuildValidationErrorSummary();
            }
        }

        /// <summary>
        /// Gets whether there are any assignment errors
        /// </summary>
        public bool HasErrors => HasAnyValidationErrors;

        /// <summary>
        /// Gets whether there are no assignments of any type configured.
        /// </summary>
        public bool HasNoAssignments
        {
            get
            {
                // A null collection counts as empty, so this property never throws.
                return (AvailableAssignments?.Count ?? 0) == 0 &&
                       (RequiredAssignments?.Count ?? 0) == 0 &&
                       (UninstallAssignments?.Count ?? 0) == 0;
            }
        }

        /// <summary>
        /// Selected available assignments (multi-selection)
        /// </summary>
        public IList SelectedAvailableAssignments
        {
            get { return _selectedAvailableAssignments; }
            set
            {
                if (SetProperty(ref _selectedAvailableAssignments, value))
                {
                    (RemoveAvailableAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Selected required assignment
        /// </summary>
        public MobileAppAssignmentWrapper SelectedRequiredAssignment
        {
            get { return _selectedRequiredAssignment; }
            set
            {
                if (SetProperty(ref _selectedRequiredAssignment, value))
                {
                    (RemoveRequiredAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Selected required assignments (multi-selection)
        /// </summary>
        public IList SelectedRequiredAssignments
        {
            get { return _selectedRequiredAssignments; }
            set
            {
                if (SetProperty(ref _selectedRequiredAssignments, value))
                {
                    (RemoveRequiredAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Selected uninstall assignment
        /// </summary>
        public MobileAppAssignmentWrapper SelectedUninstallAssignment
        {
            get { return _selectedUninstallAssignment; }
            set
            {
                if (SetProperty(ref _selectedUninstallAssignment, value))
                {
                    (RemoveUninstallAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Selected uninstall assignments (multi-selection)
        /// </summary>
        public IList SelectedUninstallAssignments
        {
            get { return _selectedUninstallAssignments; }
            set
            {
                if (SetProperty(ref _selectedUninstallAssignments, value))
                {
                    (RemoveUninstallAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Whether to enforce Intune assignments
        /// </summary>
        public bool EnforceIntuneAssignments
        {
            get { return _enforceIntuneAssignments; }
            set
            {
                if (SetProperty(ref _enforceIntuneAssignments, value))
                {
                    (OkCommand as DelegateCommand)?.RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Whether to hide the Available tab
        /// </summary>
        public bool HideAvailableTab
        {
            get { return _hideAvailableTab; }
            set { SetProperty(ref _hideAvailableTab, value); }
        }

        /// <summary>
        /// Whether to hide additional options
        /// </summary>
        public bool HideAdditionalOptions
        {
            get { return _hideAdditionalOptions; }
            set { SetProperty(ref _hideAdditionalOptions, value); }
        }

        /// <summary>
        /// Whether to let the assignments view fill available vertical space
        /// </summary>
        public bool FillAvailableSpace
        {
            get { return _fillAvailableSpace; }
            set { SetProperty(ref _fillAvailableSpace, value); }
        }

        /// <summary>
        /// Whether to show Azure filters
        /// </summary>
        public bool ShowAzureFilters
        {
            get { return _showAzureFilters; }
            set
            {
                if (SetProperty(ref _showAzureFilters, value))
                {
                    _uiLogger?.LogDebug($"ShowAzureFilters changed to: {value}");
                }
            }
        }

        /// <summary>
        /// Whether to show delivery optimization priority settings
        /// </summary>
        public bool ShowDeliveryOptimizationPriority
        {
            get { return _showDeliveryOptimizationPriority; }
            set { SetProperty(ref _showDeliveryOptimizationPriority, value); }
        }

        /// <summary>
        /// Whether targeting updates instead of applications
        /// </summary>
        public bool IsTargetingUpdates
        {
            get { return _isTargetingUpdates; }
            set { SetProperty(ref _isTargetingUpdates, value); }
        }

        /// <summary>
        /// Name of the target application or update
        /// </summary>
        public string TargetApplicationName
        {
            get { return _targetApplicationName; }
            set { SetProperty(ref _targetApplicationName, value); }
        }

        /// <summary>
        /// Window title based on target type
        /// </summary>
        public string WindowTitle
        {
            get
            {
                if (!string.IsNullOrEmpty(_targetApplicationName))
                {
                    if (!IsTargetingUpdates)
                    {
                        return $"Manage Application Assignments for {_targetApplicationName}";
                    }
                    else
                    {
                        return $"Manage Update Assignments for {_targetApplicationName}";
                    }
                }
                else
                {
                    if (!IsTargetingUpdates)
                    {
                        return "Manage Application Assignments";
                    }
                    else
                    {
                        return "Manage Update Assignments";
                    }
                }
            }
        }

        /// <summary>
        /// Collection of all assignments for saving
        /// </summary>
        public MobileAppAssignmentCollection Assignments
        {
            get
            {
                var assignments = new MobileAppAssignmentCollection();

                // Clean receives this flag, so offsets are materialized only in the
                // offset install-time mode.
                bool materializeOffsets = _installTimeManagementMethod == mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset;
                _uiLogger?.LogDebug(
                    $"Building assignment collection (installTimeMethod={_installTimeManagementMethod}, materializeOffsets={materializeOffsets}).");

                // Do not include available assignments if hidden
                if (!HideAvailableTab)
                {
                    foreach (var wrapper in AvailableAssignments)
                    {
                        // Clean changes the wrapped models in place every time this getter is
                        // read. It is not a side-effect-free read.
                        wrapper.Model.Clean(materializeOffsets);
                        assignments.Items.Add(wrapper.Model);
                    }
                }
                foreach (var wrapper in RequiredAssignments)
                {
                    wrapper.Model.Clean(materializeOffsets);
                    assignments.Items.Add(wrapper.Model);
                }
                foreach (var wrapper in UninstallAssignments)
                {
                    wrapper.Model.Clean(materializeOffsets);
                    assignments.Items.Add(wrapper.Model);
                }
                return assignments;
            }
        }
        #endregion

        #region Commands
        /// <summary>
        /// Command to add available assignment
        /// </summary>
        public ICommand AddAvailableAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to add required assignment
        /// </summary>
        public ICommand AddRequiredAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to add uninstall assignment
        /// </summary>
        public ICommand AddUninstallAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to remove available assignment
        /// </summary>
        public ICommand RemoveAvailableAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to remove required assignment
        /// </summary>
        public ICommand RemoveRequiredAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to remove uninstall assignment
        /// </summary>
        public ICommand RemoveUninstallAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to edit an assignment
        /// </summary>
        public ICommand EditAssignmentCommand { get; private set; }

        /// <summary>
        /// Command to accept changes
        /// </summary>
        public ICommand OkCommand { get; private set; }

        /// <summary>
        /// Command to cancel changes
        /// </summary>
        public ICommand CancelCommand { get; private set; }

        /// <summary>
        /// Command to edit an assignment filter
        /// </summary>
        public ICommand EditFilterCommand { get; private set; }
        #endregion

        #region Public Methods
        /// <summary>
        /// Resolves which cell editor (if any) applies to a given column header in the assignments DataGrid.
        /// </summary>
        public static AssignmentCellEditor ResolveCellEditor(string columnHeader)
        {
            if (string.IsNullOrWhiteSpace(columnHeader))
            {
                return AssignmentCellEditor.None;
            }

            // The header is trimmed before matching, so " Deadline " still maps to the assignment
            // editor. Matching stays case-sensitive.
            switch (columnHeader.Trim())
            {
                case FilterColumnHeader:
                    return AssignmentCellEditor.Filter;
                case AvailableTimeColumnHeader:
                case DeadlineColumnHeader:
                case GracePeriodColumnHeader:
                    return AssignmentCellEditor.Assignment;
                default:
                    return AssignmentCellEditor.None;
            }
        }

        /// <summary>
        /// Gets the command associated with the given cell editor
        /// </summary>
        public ICommand GetCellEditorCommand(AssignmentCellEditor editor)
        {
            switch (editor)
            {
                case AssignmentCellEditor.Assignment:
                    return EditAssignmentCommand;
                case AssignmentCellEditor.Filter:
                    return EditFilterCommand;
                default:
                    return null;
            }
        }

        /// <summary>
        /// Determines whether a single-click on a cell can activate the editor.
        /// </summary>
        public bool CanActivateCell(MobileAppAssignmentWrapper assignment, AssignmentCellEditor editor)
        {
            if (assignment == null || editor == AssignmentCellEditor.None)
            {
                return false;
            }

            // Exclude rows have no filter or schedule settings, so clicks on their cells never
            // open an editor.
            if (assignment.IsExcludeMode)
            {
                return false;
            }

            if (editor == AssignmentCellEditor.Filter)
            {
                // A filter cell is editable only when filters are shown and the row's FilterMode
                // is not None. A null or empty FilterMode counts as None.
                if (!ShowAzureFilters || IsFilterModeNone(assignment.FilterMode))
                {
                    return false;
                }
            }

            var command = GetCellEditorCommand(editor);
            return command != null && command.CanExecute(assignment);
        }

        /// <summary>
        /// Activates a cell editor for the given assignment and cell editor type.
        /// </summary>
        public bool ActivateCell(MobileAppAssignmentWrapper assignment, string columnHeader)
        {
            var editor = ResolveCellEditor(columnHeader);
            if (!CanActivateCell(assignment, editor))
            {
                return false;
            }

            // CanActivateCell has just confirmed that a command exists, so this call is never on
            // null.
            this.GetCellEditorCommand(editor).Execute(assignment);
            return true;
        }
        #endregion

        #region Private Methods
        /// <summary>
        /// Validates all assignments and updates validation errors
        /// </summary>
        private void ValidateAllAssignments()
        {
            // Clear existing errors
            ClearValidationErrors();

            // Validate all assignment collections
            ValidateAssignmentCollection("Required", RequiredAssignments);

            // The Available collection is validated only while its tab is shown, which matches
            // what the Assignments getter includes.
            if (!HideAvailableTab)
            {
                ValidateAssignmentCollection("Available", AvailableAssignments);
            }

            ValidateAssignmentCollection("Uninstall", UninstallAssignments);
        }

        /// <summary>
        /// Validates a specific assignment collection
        /// </summary>
        /// <param name="assignmentType">The type of assignment (Required, Available, Uninstall)</param>
        /// <param name="assignments">The collection to validate</param>
        private void ValidateAssignmentCollection(string assignmentType, ObservableCollection<MobileAppAssignmentWrapper> assignments)
        {
            if (assignments == null) return;

            foreach (var assignment in assignments)
            {
                ValidateAssignment(assignmentType, assignment);
            }
        }

        /// <summary>
        /// Validates a single assignment
        /// </summary>
        /// <param name="assignmentType">The type of assignment</param>
        /// <param name="assignment">The assignment to validate</param>
        private void ValidateAssignment(string assignmentType, MobileAppAssignmentWrapper assignment)
        {
            // The "Unknown Group" fallback means the empty-name check below never sees null, only
            // an empty string.
            var groupName = assignment.Target?.groupName ?? "Unknown Group";

            // Only validate group names if the assignment actually has a group assigned
            // Empty group assignments should not be treated as validation errors
            if (!string.IsNullOrEmpty(assignment.Target?.groupId))
            {
                // Check for unresolved or deleted group names
                // "#microsoft.graph.groupAssignmentTarget" occurs when an app assignment points to a group that currently does not exist
                // [Deleted Group: ...] marks a group that no longer exists
                bool isUnresolvedGuid = ValidationService.IsLikelyGuid(groupName);
                bool isEmptyGroupName = string.IsNullOrEmpty(groupName);

                if (isEmptyGroupName || isUnresolvedGuid)
                {
                    ValidateAndUpdateError(assignmentType, groupName, "GroupName",
                        "Group name", "Group name not resolved", ValidationSeverity.Error);
                }
                else if (groupName == "#microsoft.graph.groupAssignmentTarget" ||
                         groupName.StartsWith("[Deleted Group:", StringComparison.OrdinalIgnoreCase))
                {
                    ValidateAndUpdateError(assignmentType, groupName, "GroupName",
                        "Group", "Group has been deleted from Intune", ValidationSeverity.Error);
                }
                else
                {
                    // The error key is built from category, group name and field. Two groups with
                    // the same display name in one category share an error entry.
                    RemoveValidationError($"{assignmentType}|{groupName}|GroupName");
                }
            }

            // Exclude assignments don't support filters, offsets, delivery/restart, or notifications.
            if (assignment.IsExcludeMode)
            {
                // Exclude rows skip filter validation. Because all errors were cleared first, no
                // old filter error can remain for them.
                return;
            }

            // Validate filter - only require a filter when one is actually configured
            // (FilterMode = Include/Exclude). FilterMode = "None" means no filter is used,
            // so a missing deviceAndAppManagementAssignmentFilterId is normal and not an error.
            if (!string.Equals(assignment.FilterMode, "None", StringComparison.OrdinalIgnoreCase))
            {
                if (string.IsNullOrEmpty(assignment.Target?.deviceAndAppManagementAssignmentFilterId))
                {
                    ValidateAndUpdateError(assignmentType, groupName, "Filter",
                        "Filter",
                        "Filter mode selected but no filter assigned", ValidationSeverity.Error);
                }
                else
                {
                    // Filter is valid - remove any "missing filter" error
                    RemoveValidationError($"{assignmentType}|{groupName}|Filter");
                }
            }
            else
            {
                // FilterMode is None - ensure no stale "missing filter" error remains.
                RemoveValidationError($"{assignmentType}|{groupName}|Filter");
            }
        }

        /// <summary>
        /// Builds a generic validation error summary from stored validation errors
        /// </summary>
        /// <returns>Formatted summary of all validation errors</returns>
        protected override string BuildValidationErrorSummary()
        {
            // Categories are sorted by name, giving the order Available, Required, Uninstall no
            // matter which was validated first.
            var categorizedErrors = _validationErrors
                .GroupBy(e => e.Category)
                .OrderBy(g => g.Key);

            var summaryLines = new List<string>();
            summaryLines.Add("Validation Errors:");
            summaryLines.Add(new string('-', 40));

            foreach (var category in categorizedErrors)
            {
                summaryLines.Add($"  {category.Key} Assignments:");
                foreach (var validationError in category)
                {
                    summaryLines.Add($"    • {validationError.Context}: {validationError.ErrorMessage}");
                }
            }

            summaryLines.Add("");
            summaryLines.Add($"Total: {_validationErrors.Count} error(s)");

            return string.Join("\n", summaryLines);
        }

        /// <summary>
        /// Initializes collections
        /// </summary>
        private void InitializeCollections()
        {
            AvailableAssignments = new ObservableCollection<MobileAppAssignmentWrapper>();
            RequiredAssignments = new ObservableCollection<MobileAppAssignmentWrapper>();
            UninstallAssignments = new ObservableCollection<MobileAppAssignmentWrapper>();
            _selectedAvailableAssignments = new ArrayList();
            _selectedRequiredAssignments = new ArrayList();
            _selectedUninstallAssignments = new ArrayList();

            // Subscribe to collection changes
            AvailableAssignments.CollectionChanged += (s, e) =>
            {
                ValidateAllAssignments();
                RaisePropertyChanged(nameof(HasNoAssignments));
            };
            RequiredAssignments.CollectionChanged += (s, e) =>
            {
                ValidateAllAssignments();
                RaisePropertyChanged(nameof(HasNoAssignments));
            };
            UninstallAssignments.CollectionChanged += (s, e) =>
            {
                ValidateAllAssignments();
                RaisePropertyChanged(nameof(HasNoAssignments));
            };
        }

        /// <summary>
        /// Loads async data after ViewModel construction
        /// </summary>
        /// <returns>Task that completes when data loading is finished</returns>
        public override async Task LoadAsync()
        {
            await LoadAssignments(_assignments);
        }

        /// <summary>
        /// Loads existing assignments
        /// </summary>
        /// <param name="assignments">Collection of assignments to load</param>
        private async Task LoadAssignments(List<MobileAppAssignment> assignments)
        {
            // A null list loads nothing and leaves all three collections empty. An empty list
            // reaches the same end after logging.
            if (assignments == null) return;

            // Surface the incoming intents so we can diagnose missing Required targets.
            _uiLogger?.LogDebug(
                $"[ADO-51589] LoadAssignments incoming for '{_targetApplicationName}': count={assignments.Count}, " +
                $"HideAvailableTab={HideAvailableTab}, byIntent=[" +
                string.Join(", ",
                    assignments.GroupBy(a => a.intent).Select(g => $"{g.Key}={g.Count()}")) + "].");

            foreach (var assignment in assignments)
            {
                var wrapper = new MobileAppAssignmentWrapper(assignment);
                // The handler is attached before the wrapper is added, so the single-include rule
                // applies from the start.
                wrapper.PropertyChanged += Wrapper_PropertyChanged;

                switch (assignment.intent)
                {
                    case MobileAppAssignment.installIntent.available:
                        // When the tab is hidden, Available intents are dropped here and never
                        // returned by Assignments.
                        if (!HideAvailableTab)
                        {
                            AvailableAssignments.Add(wrapper);
                        }
                        break;
                    case MobileAppAssignment.installIntent.required:
                        RequiredAssignments.Add(wrapper);
                        break;
                    case MobileAppAssignment.installIntent.uninstall:
                        UninstallAssignments.Add(wrapper);
                        break;
                    // Intents with no mapping are only logged and then dropped, so they are
                    // missing from the saved result.
                    default:
                        // Catch-all for any future or unrecognised intent values so they aren't silently lost.
                        _uiLogger?.LogDebug(
                            $"[ADO-51589] LoadAssignments dropped assignment with unmapped intent '{assignment.intent}' " +
                            $"(group={assignment.target?.groupName ?? assignment.target?.groupId}).");
                        break;
                }
            }

            _uiLogger?.LogDebug(
                $"[ADO-51589] LoadAssignments routed for '{_targetApplicationName}': Required={RequiredAssignments.Count}, " +
                $"Available={AvailableAssignments.Count}, Uninstall={UninstallAssignments.Count}.");

            // Resolve group names after loading assignments
            if (assignments != null && assignments.Count > 0)
            {
                // Group names are resolved before filter names, and both run one call at a time
                // per assignment, so a long list means that many sequential API calls.
                await ResolveGroupNamesAsync();
                // Resolve Azure filter display names from stored filter IDs
                await ResolveFilterNamesAsync();
            }
        }

        /// <summary>
        /// Resolves group names for all loaded assignments
        /// </summary>
        private async Task ResolveGroupNamesAsync()
        {
            // Combine all assignment collections for processing
            var allAssignments = new List<MobileAppAssignmentWrapper>();
            allAssignments.AddRange(AvailableAssignments);
            allAssignments.AddRange(RequiredAssignments);
            allAssignments.AddRange(UninstallAssignments);

            foreach (var assignmentWrapper in allAssignments)
            {
                var target = assignmentWrapper.Target;

                // Only resolve if we have a group ID but no name, or if we have a GUID masquerading as the name
                if (!string.IsNullOrEmpty(target?.groupId) &&
                    (string.IsNullOrEmpty(target.groupName) ||
                     target.groupName == target.groupId ||
                     ValidationService.IsLikelyGuid(target.groupName) ||
                     target.groupName == "#microsoft.graph.groupAssignmentTarget"))
                {
                    // Skip special group types that don't have resolvable names via Graph API
                    if (target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers ||
                        target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices)
                    {
                        // Skip - these are not real groups with resolvable names
                        continue;
                    }

                    var groupName = await ExecuteConfigApiCallAsync(
                        () => _intuneClient.GetGroupName(_tenant.Id, target.groupId, target.odataType),
                        $"resolving group name for {target.groupId}",
                        "Error Resolving Group Name");

                    // A null result leaves the existing name unchanged, so the unresolved-name
                    // error stays in place.
                    if (groupName != null)
                    {
                        // Check if the Graph API returned a special "deleted group" marker
                        if (groupName == "#microsoft.graph.groupAssignmentTarget")
                        {
                            _uiLogger?.LogWarning($"Group with ID {target.groupId} appears to have been deleted from Intune (returned: {groupName})");
                            assignmentWrapper.UpdateGroupName($"[Deleted Group: {target.groupId}]");
                        }
                        else
                        {
                            assignmentWrapper.UpdateGroupName(groupName);
                        }
                    }
                }
            }

            // Re-validate after name resolution
            ValidateAllAssignments();
        }

        private async Task ResolveFilterNamesAsync()
        {
            // Combine all assignment collections for processing
            var allAssignments = new List<MobileAppAssignmentWrapper>();
            allAssignments.AddRange(AvailableAssignments);
            allAssignments.AddRange(RequiredAssignments);
            allAssignments.AddRange(UninstallAssignments);

            foreach (var assignmentWrapper in allAssignments)
            {
                var target = assignmentWrapper.Target;

                // Only resolve if we have a filter ID but no display name on the model
                if (!string.IsNullOrEmpty(target?.deviceAndAppManagementAssignmentFilterId) &&
                    string.IsNullOrEmpty(target.filterName))
                {
                    var filter = await ExecuteConfigApiCallAsync(
                        () => _intuneClient.GetFilterByIdAsync(_tenant.Id, target.deviceAndAppManagementAssignmentFilterId),
                        $"resolving filter name for {target.deviceAndAppManagementAssignmentFilterId}",
                        "Error Resolving Filter Name");

                    if (filter != null)
                    {
                        assignmentWrapper.UpdateFilterName(filter.displayName);
                    }
                }
            }
        }

        /// <summary>
        /// Initializes commands
        /// </summary>
        private void InitializeCommands()
        {
            AddAvailableAssignmentCommand = new DelegateCommand(AddAvailableAssignment, () => !IsLoading);
            AddRequiredAssignmentCommand = new DelegateCommand(AddRequiredAssignment, () => !IsLoading);
            AddUninstallAssignmentCommand = new DelegateCommand(AddUninstallAssignment, () => !IsLoading);
            // Multi-selection or single-selection either enables removal. The remove methods use
            // the multi-selection list first.
            RemoveAvailableAssignmentCommand = new DelegateCommand(RemoveAvailableAssignment, () => !IsLoading && (SelectedAvailableAssignments?.Count > 0 || SelectedAvailableAssignment != null));
            RemoveRequiredAssignmentCommand = new DelegateCommand(RemoveRequiredAssignment, () => !IsLoading && (SelectedRequiredAssignments?.Count > 0 || SelectedRequiredAssignment != null));
            RemoveUninstallAssignmentCommand = new DelegateCommand(RemoveUninstallAssignment, () => !IsLoading && (SelectedUninstallAssignments?.Count > 0 || SelectedUninstallAssignment != null));
            EditAssignmentCommand = new DelegateCommand<MobileAppAssignmentWrapper>(EditAssignment, assignment => !IsLoading && assignment != null);
            EditFilterCommand = new DelegateCommand<MobileAppAssignmentWrapper>(EditFilter, assignment => !IsLoading && assignment != null);
            OkCommand = new DelegateCommand(AcceptChanges, CanExecuteOkCommand);
            CancelCommand = new DelegateCommand(CancelChanges, () => !IsLoading);
        }

        /// <summary>
        /// OK depends only on loading state. Validation errors do not block accepting.
        /// </summary>
        private bool CanExecuteOkCommand()
        {
            var canExecute = !IsLoading;
            _uiLogger?.LogDebug($"CanExecuteOkCommand: IsLoading={IsLoading}, Result={canExecute}");
            return canExecute;
        }
        #endregion

        #region Command Implementation
        /// <summary>
        /// Adds an available assignment
        /// </summary>
        private void AddAvailableAssignment()
        {
            ShowGroupSelector(IntuneAssignmentIntentType.AvailableAssignment);
        }

        /// <summary>
        /// Adds a required assignment
        /// </summary>
        private void AddRequiredAssignment()
        {
            ShowGroupSelector(IntuneAssignmentIntentType.RequiredAssignment);
        }

        /// <summary>
        /// Adds an uninstall assignment
        /// </summary>
        private void AddUninstallAssignment()
        {
            ShowGroupSelector(IntuneAssignmentIntentType.UninstallAssignment);
        }

        /// <summary>
        /// Shows the group selector dialog
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        private void ShowGroupSelector(IntuneAssignmentIntentType intent)
        {
            try
            {
                // Convert wrappers to models for the selector
                var selectedGroups = GetSelectedGroupList(intent);
                var selectorView = _subFormFactory
                    .CreateEntraIDGroupSelectorView(_tenant.Id, selectedGroups)
                    .OwnedBy(this);

                if (selectorView.ShowDialog() == true)
                {
                    // The cast result is used without a null check. A different DataContext
                    // throws, and the catch below only logs it.
                    var selectorViewModel = selectorView.DataContext as EntraIDGroupSelectorViewModel;

                    // Add selected groups as assignments
                    AddAssignments(intent, selectorViewModel.SelectedGroupsList);

                    // Handle special groups
                    if (selectorViewModel.IsAllUserSelected)
                    {
                        AddAllUserAssignments(intent);
                    }

                    if (selectorViewModel.IsAllDevicesSelected)
                    {
                        AddAllDeviceAssignments(intent);
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"Error showing group selector for {intent}", ex);
            }
        }

        /// <summary>
        /// Gets the currently selected group list for a specific intent
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        /// <returns>List of assignments for the intent</returns>
        private List<MobileAppAssignment> GetSelectedGroupList(IntuneAssignmentIntentType intent)
        {
            var assignments = new List<MobileAppAssignment>();

            var collection = intent switch
            {
                IntuneAssignmentIntentType.AvailableAssignment => AvailableAssignments,
                IntuneAssignmentIntentType.RequiredAssignment => RequiredAssignments,
                IntuneAssignmentIntentType.UninstallAssignment => UninstallAssignments,
                _ => new ObservableCollection<MobileAppAssignmentWrapper>()
            };

            // For an unknown intent an empty list is returned, not an error.
            assignments.AddRange(collection.Select(vm => vm.Model));
            return assignments;
        }

        /// <summary>
        /// Adds an all users assignment
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        private void AddAllUserAssignments(IntuneAssignmentIntentType intent)
        {
            var targetCollection = intent switch
            {
                IntuneAssignmentIntentType.AvailableAssignment => AvailableAssignments,
                IntuneAssignmentIntentType.RequiredAssignment => RequiredAssignments,
                IntuneAssignmentIntentType.UninstallAssignment => UninstallAssignments,
                _ => null
            };

            if (targetCollection == null) return;

            // Only one All Users entry is kept per category. The same type can still exist in
            // another category, because the single-include rule covers only entries with a
            // groupId.
            var alreadyExists = targetCollection.Any(assignment =>
                assignment.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllUsers);

            // Check if group already exists
            if (!alreadyExists)
            {
                var newAssignment = new MobileAppAssignment
                {
                    intent = ResolveIntent(intent),
                    target = new deviceAndAppManagementAssignmentTarget
                    {
                        TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllUsers,
                        groupName = "All Users"
                    },
                    settings = new mobileAppAssignmentSettings()
                };

                var wrapper = new MobileAppAssignmentWrapper(newAssignment);
                wrapper.PropertyChanged += Wrapper_PropertyChanged;
                _uiLogger?.LogInformation($"Added {newAssignment.target.groupName} to {intent} for {_targetApplicationName}");
                targetCollection.Add(wrapper);
            }
        }

        /// <summary>
        /// Adds an all devices assignment
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        private void AddAllDeviceAssignments(IntuneAssignmentIntentType intent)
        {
            var targetCollection = intent switch
            {
                IntuneAssignmentIntentType.AvailableAssignment => AvailableAssignments,
                IntuneAssignmentIntentType.RequiredAssignment => RequiredAssignments,
                IntuneAssignmentIntentType.UninstallAssignment => UninstallAssignments,
                _ => null
            };

            if (targetCollection == null) return;

            // Only one All Devices entry is kept per category. As with All Users, it is not
            // checked against the other categories.
            var alreadyExists = targetCollection.Any(assignment =>
                assignment.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.AllDevices);

            // Check if group already exists
            if (!alreadyExists)
            {
                var newAssignment = new MobileAppAssignment
                {
                    intent = ResolveIntent(intent),
                    target = new deviceAndAppManagementAssignmentTarget
                    {
                        TargetType = deviceAndAppManagementAssignmentTarget.GroupType.AllDevices,
                        groupName = "All Devices"
                    },
                    settings = new mobileAppAssignmentSettings()
                };

                var wrapper = new MobileAppAssignmentWrapper(newAssignment);
                wrapper.PropertyChanged += Wrapper_PropertyChanged;
                _uiLogger?.LogInformation($"Added {newAssignment.target.groupName} to {intent} for {_targetApplicationName}");
                targetCollection.Add(wrapper);
            }
        }

        /// <summary>
        /// Removes the selected available assignment
        /// </summary>
        private void RemoveAvailableAssignment()
        {
            var assignmentsToRemove = new List<MobileAppAssignmentWrapper>();

            // Check for multi-selection first
            if (SelectedAvailableAssignments != null && SelectedAvailableAssignments.Count > 0)
            {
                foreach (var item in SelectedAvailableAssignments)
                {
                    if (item is MobileAppAssignmentWrapper wrapper)
                    {
                        assignmentsToRemove.Add(wrapper);
                    }
                }
            }
            // Fall back to single selection for backward compatibility
            else if (SelectedAvailableAssignment != null)
            {
                assignmentsToRemove.Add(SelectedAvailableAssignment);
            }

            // A copy is iterated because removing from the collection can change the bound
            // selection list.
            foreach (var assignment in assignmentsToRemove)
            {
                _uiLogger?.LogInformation("Removing " + assignment.Target.groupName + " from Available Assignments for " + _targetApplicationName);
                AvailableAssignments.Remove(assignment);
            }

            if (assignmentsToRemove.Count > 0)
            {
                SelectedAvailableAssignment = null;
            }

            (RemoveAvailableAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Removes the selected required assignment
        /// </summary>
        private void RemoveRequiredAssignment()
        {
            var assignmentsToRemove = new List<MobileAppAssignmentWrapper>();

            // Check for multi-selection first
            if (SelectedRequiredAssignments != null && SelectedRequiredAssignments.Count > 0)
            {
                foreach (var item in SelectedRequiredAssignments)
                {
                    if (item is MobileAppAssignmentWrapper wrapper)
                    {
                        assignmentsToRemove.Add(wrapper);
                    }
                }
            }
            // Fall back to single selection for backward compatibility
            else if (SelectedRequiredAssignment != null)
            {
                assignmentsToRemove.Add(SelectedRequiredAssignment);
            }

            foreach (var assignment in assignmentsToRemove)
            {
                _uiLogger?.LogInformation("Removing " + assignment.Target.groupName + " from Required Assignments for " + _targetApplicationName);
                RequiredAssignments.Remove(assignment);
            }

            if (assignmentsToRemove.Count > 0)
            {
                SelectedRequiredAssignment = null;
            }

            (RemoveRequiredAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Removes the selected uninstall assignment
        /// </summary>
        private void RemoveUninstallAssignment()
        {
            var assignmentsToRemove = new List<MobileAppAssignmentWrapper>();

            // Check for multi-selection first
            if (SelectedUninstallAssignments != null && SelectedUninstallAssignments.Count > 0)
            {
                foreach (var item in SelectedUninstallAssignments)
                {
                    if (item is MobileAppAssignmentWrapper wrapper)
                    {
                        assignmentsToRemove.Add(wrapper);
                    }
                }
            }
            // Fall back to single selection for backward compatibility
            else if (SelectedUninstallAssignment != null)
            {
                assignmentsToRemove.Add(SelectedUninstallAssignment);
            }

            foreach (var assignment in assignmentsToRemove)
            {
                _uiLogger?.LogInformation("Removing " + assignment.Target.groupName + " from Uninstall Assignments for " + _targetApplicationName);
                UninstallAssignments.Remove(assignment);
            }

            if (assignmentsToRemove.Count > 0)
            {
                SelectedUninstallAssignment = null;
            }

            (RemoveUninstallAssignmentCommand as DelegateCommand)?.RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Edits the selected assignment
        /// </summary>
        /// <param name="assignmentWrapper">The wrapper of the assignment to edit</param>
        private void EditAssignment(MobileAppAssignmentWrapper assignmentWrapper)
        {
            if (assignmentWrapper == null) return;

            try
            {
                // Group Name
                var groupName = assignmentWrapper.Target?.groupName ?? "Unknown Group";

                var editorView = _subFormFactory
                    .CreateIntuneAssignmentEditorView(assignmentWrapper.Settings, assignmentWrapper.Intent, _installTimeManagementMethod, groupName)
                    .OwnedBy(this);

                if (editorView.ShowDialog() == true)
                {
                    // A DataContext of any other type makes this null and throws on
                    // UpdateSettings. The catch below only logs it.
                    var editorViewModel = editorView.DataContext as AssignmentEditorViewModel;
                    assignmentWrapper.UpdateSettings(editorViewModel.AssignmentSettings);

                    // Re-validate after settings change
                    ValidateAllAssignments();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error editing assignment settings", ex);
            }
        }

        private static bool IsFilterModeNone(string filterMode)
        {
            return string.IsNullOrEmpty(filterMode) ||
                   string.Equals(filterMode, "None", StringComparison.OrdinalIgnoreCase);
        }

        private void EditFilter(MobileAppAssignmentWrapper vm)
        {
            // The filter is applied under the same guards as CanActivateCell, so running the
            // command directly cannot bypass them.
            if (vm == null || !ShowAzureFilters)
            {
                return;
            }

            if (IsFilterModeNone(vm.FilterMode))
            {
                return;
            }

            try
            {
                var filterView = _subFormFactory.CreateFilterEditorViewModel(_tenant.Id).OwnedBy(this);
                // filterViewModel is read only after OK and only when a filter was chosen.
                // Cancelling leaves the current filter unchanged.
                var filterViewModel = filterView.DataContext as FilterEditorViewModel;

                if (filterView.ShowDialog() == true)
                {
                    if (filterViewModel.SelectedFilter != null)
                    {
                        vm.Target.deviceAndAppManagementAssignmentFilterId = filterViewModel.SelectedFilter.Id;
                        vm.UpdateFilterName(filterViewModel.SelectedFilter.DisplayName);
                    }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error editing assignment filter", ex);
                MessageDialogService.ShowError($"An error occurred while editing the filter: {ex.Message}");
            }
        }

        /// <summary>
        /// Accepts changes and closes dialog
        /// </summary>
        private void AcceptChanges()
        {
            try
            {
                // ValidateAssignments always returns true, so OK closes the dialog even when there
                // are validation errors.
                if (ValidateAssignments())
                {
                    DialogResult = true;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("Error in AcceptChanges", ex);
            }
        }

        /// <summary>
        /// Cancels changes and closes dialog
        /// </summary>
        private void CancelChanges()
        {
            DialogResult = false;
        }

        /// <summary>
        /// Validates assignments before accepting
        /// </summary>
        /// <returns>True if valid, false otherwise</returns>
        private bool ValidateAssignments()
        {
            // Validation is handled reactively, so we just return true
            return true;
        }

        /// <summary>
        /// Converts IntuneAssignmentIntentType to MobileAppAssignment.installIntent
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        /// <returns>Converted install intent</returns>
        private MobileAppAssignment.installIntent ResolveIntent(IntuneAssignmentIntentType intent)
        {
            switch (intent)
            {
                case IntuneAssignmentIntentType.AvailableAssignment:
                    return MobileAppAssignment.installIntent.available;
                case IntuneAssignmentIntentType.RequiredAssignment:
                    return MobileAppAssignment.installIntent.required;
                case IntuneAssignmentIntentType.UninstallAssignment:
                    return MobileAppAssignment.installIntent.uninstall;
                default:
                    // AddAllUserAssignments and AddAllDeviceAssignments return early on an
                    // unmapped intent, but AddAssignments throws before it gets here.
                    throw new ArgumentOutOfRangeException(nameof(intent), "Unable to map provided IntuneAssignmentIntentType to installIntent");
            }
        }

        /// <summary>
        /// Enforces single include rule: when a group is set to Include in one category,
        /// ALL other categories where this group exists are automatically changed to Exclude.
        /// This ensures a group is never included in multiple categories.
        /// </summary>
        private void Wrapper_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            // Only a change of Mode can break the one-Include-per-group rule. The other properties
            // listed below only trigger re-validation.
            if (e.PropertyName == nameof(MobileAppAssignmentWrapper.Mode))
            {
                var wrapper = sender as MobileAppAssignmentWrapper;
                // Only switching to Include triggers enforcement. Switching to Exclude never
                // changes other categories, so a group can end up excluded everywhere.
                if (wrapper != null && wrapper.Mode == "Include")
                {
                    // Only enforce if this is a group assignment (not All Users/All Devices)
                    if (!string.IsNullOrEmpty(wrapper.Target?.groupId))
                    {
                        // Setting other.Mode to Exclude inside EnforceSingleIncludeRule raises
                        // PropertyChanged again on that wrapper. That does not recurse, because
                        // its Mode is then Exclude and the Include branch is skipped.
                        EnforceSingleIncludeRule(wrapper);
                    }
                }
            }

            // Re-validate when any assignment changes
            if (e.PropertyName == nameof(MobileAppAssignmentWrapper.Mode) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.FilterMode) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.Settings) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.DeadlineDisplay) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.AvailableTimeDisplay) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.GracePeriodDisplay) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.FilterNameDisplay) ||
                e.PropertyName == nameof(MobileAppAssignmentWrapper.Target))
            {
                ValidateAllAssignments();
            }
        }

        /// <summary>
        /// When a group is set to Include in one assignment category,
        /// automatically change it to Exclude in ALL other categories.
        /// This enforces the rule that a group can only be included once.
        /// </summary>
        private void EnforceSingleIncludeRule(MobileAppAssignmentWrapper includedWrapper)
        {
            // Group ids are compared ignoring case throughout, so ids that differ only in casing
            // count as the same group.
            var groupId = includedWrapper.Target.groupId;

            // Determine which collection the included wrapper belongs to
            bool isInAvailable = AvailableAssignments.Contains(includedWrapper);
            bool isInRequired = RequiredAssignments.Contains(includedWrapper);
            bool isInUninstall = UninstallAssignments.Contains(includedWrapper);

            // Update other categories across all categories regardless of which one triggered the change
            if (!isInAvailable)
            {
                // FirstOrDefault finds only the first entry per category. This relies on
                // AddAssignments never adding the same group twice to one category.
                var other = AvailableAssignments.FirstOrDefault(a => string.Equals(a.Target.groupId, groupId, StringComparison.OrdinalIgnoreCase));
                if (other != null && other.Mode == "Include")
                {
                    other.Mode = "Exclude";
                    _uiLogger?.LogInformation($"Automatically changed {other.Target.groupName} in Available to Exclude (group now Included in another category)");
                }
            }

            if (!isInRequired)
            {
                var other = RequiredAssignments.FirstOrDefault(a => string.Equals(a.Target.groupId, groupId, StringComparison.OrdinalIgnoreCase));
                if (other != null && other.Mode == "Include")
                {
                    other.Mode = "Exclude";
                    _uiLogger?.LogInformation($"Automatically changed {other.Target.groupName} in Required to Exclude (group now Included in another category)");
                }
            }

            if (!isInUninstall)
            {
                var other = UninstallAssignments.FirstOrDefault(a => string.Equals(a.Target.groupId, groupId, StringComparison.OrdinalIgnoreCase));
                if (other != null && other.Mode == "Include")
                {
                    other.Mode = "Exclude";
                    _uiLogger?.LogInformation($"Automatically changed {other.Target.groupName} in Uninstall to Exclude (group now Included in another category)");
                }
            }
        }

        /// <summary>
        /// Adds new assignments for the specified intent based on the selected groups.
        /// Handles duplicate detection and cross-category inclusion rules.
        /// </summary>
        /// <param name="intent">The assignment intent</param>
        /// <param name="groups">List of selected groups to create assignments for</param>
        public void AddAssignments(IntuneAssignmentIntentType intent, List<AzureGroup> groups)
        {
            // Get the target collection
            var targetCollection = intent switch
            {
                IntuneAssignmentIntentType.AvailableAssignment => AvailableAssignments,
                IntuneAssignmentIntentType.RequiredAssignment => RequiredAssignments,
                IntuneAssignmentIntentType.UninstallAssignment => UninstallAssignments,
                _ => throw new ArgumentOutOfRangeException(nameof(intent))
            };

            // groups must not be null. A null list throws here and is caught by
            // ShowGroupSelector's handler.
            foreach (var group in groups)
            {
                // Check if group already exists in any collection
                var existsInAvailable = AvailableAssignments.Any(a =>
                    (a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup ||
                     a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup) &&
                    string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));

                var existsInRequired = RequiredAssignments.Any(a =>
                    (a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup ||
                     a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup) &&
                    string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));

                var existsInUninstall = UninstallAssignments.Any(a =>
                    (a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup ||
                     a.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup) &&
                    string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));

                // Check if it already exists in the target collection
                var alreadyExists = targetCollection.Any(assignment =>
                    (assignment.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup ||
                     assignment.Target.TargetType == deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup) &&
                    string.Equals(assignment.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));

                // If the group is already in the target category, it is skipped silently, whatever
                // its mode there.
                if (!alreadyExists)
                {
                    var includedInOtherCategory = false;
                    String otherCategory = null;

                    // If adding to Required or Uninstall and this group is already included in Available
                    if (intent != IntuneAssignmentIntentType.AvailableAssignment && existsInAvailable)
                    {
                        var existing = AvailableAssignments.FirstOrDefault(a =>
                            string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));
                        if (existing?.Mode == "Include")
                        {
                            includedInOtherCategory = true;
                            otherCategory = "Available";
                        }
                    }

                    // If adding to Available or Uninstall and this group is already included in Required
                    if (intent != IntuneAssignmentIntentType.RequiredAssignment && existsInRequired)
                    {
                        var existing = RequiredAssignments.FirstOrDefault(a =>
                            string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));
                        if (existing?.Mode == "Include")
                        {
                            includedInOtherCategory = true;
                            otherCategory = "Required";
                        }
                    }

                    // If adding to Available or Required and this group is already included in Uninstall
                    if (intent != IntuneAssignmentIntentType.UninstallAssignment && existsInUninstall)
                    {
                        var existing = UninstallAssignments.FirstOrDefault(a =>
                            string.Equals(a.Target.groupId, group.id, StringComparison.OrdinalIgnoreCase));
                        if (existing?.Mode == "Include")
                        {
                            includedInOtherCategory = true;
                            otherCategory = "Uninstall";
                        }
                    }

                    // Map AzureGroup to mobileAppAssignmentTarget, setting Exclude mode if group already included elsewhere
                    var targetType = includedInOtherCategory
                        ? deviceAndAppManagementAssignmentTarget.GroupType.ExcludedGroup
                        : deviceAndAppManagementAssignmentTarget.GroupType.IncludedGroup;

                    var newAssignment = new MobileAppAssignment
                    {
                        intent = ResolveIntent(intent),
                        target = new deviceAndAppManagementAssignmentTarget
                        {
                            groupId = group.id,
                            TargetType = targetType,
                            groupName = group.displayName
                        },
                        settings = new mobileAppAssignmentSettings()
                    };

                    // Wrap in MobileAppAssignmentWrapper and subscribe to property changes
                    var wrapper = new MobileAppAssignmentWrapper(newAssignment);
                    wrapper.PropertyChanged += Wrapper_PropertyChanged;

                    var modeStatus = includedInOtherCategory ? "Exclude" : "Include";
                    var modeExplanation = includedInOtherCategory
                        ? $" (automatically set to Exclude because group is already Included in {otherCategory})"
                        : "";
                    _uiLogger?.LogInformation($"Added {newAssignment.target.groupName} to {intent} as {modeStatus} for {TargetApplicationName}{modeExplanation}");

                    targetCollection.Add(wrapper);
                }
            }

            // Resolve names after adding new groups
            _ = Task.Run(async () => await ResolveGroupNamesAsync());

        }

        #endregion
    }
}
