/*
 * Builds a picker list in which each row is either one architecture (x86, x64 or ARM64) or one OS
 * requirement (User or Machine), then writes the combined choice back to the product. LoadAsync
 * decides which architectures apply by taking the first concrete answer from the product's defined
 * architectures, a stored override, inference from the product name or include rule, and inference
 * from the SQL search target. It seeds each row's selection from the state captured in the
 * constructor, and adds User/Machine rows only for IntuneApps. OnWrapperPropertyChanged enforces
 * the selection rules on every IsSelected change, detaching itself around its own writes so they
 * do not re-enter it. OnOkExecute ORs the selected flags and stores None for both when they equal
 * the loaded default.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Factories;
using static PelbeFen.Enums;
using TordeNia;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using velveren.Logger.Extensions;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// ViewModel for the Applicable Architecture picker dialog.
    /// Shows a single rule selection list where both <see cref="OSRequirement"/>
    /// rules and <see cref="ApplicationRequirementArchitecture"/> rules are mixed.
    /// </summary>
    public class ApplicableArchitectureViewModel : PickerDialogViewModelBase<ApplicableArchitectureWrapper>
    {
        /// <summary>
        /// The product being edited; the constructor guarantees its ApplicableArchitectures is
        /// non-null, and OnOkExecute writes the result into it.
        /// </summary>
        private readonly Product _product;
        /// <summary>
        /// Architectures stored on the product when the dialog was built. LoadAsync pre-selects
        /// matching rows, and treats an empty list as "select every applicable architecture".
        /// </summary>
        private readonly List<ApplicationRequirementArchitecture> _selectedArchitectures;
        /// <summary>
        /// OS requirements stored at construction; LoadAsync uses them to set the initial
        /// IsSelected of the User and Machine rows.
        /// </summary>
        private readonly List<OSRequirement> _selectedOSRequirement;

        /// <summary>
        /// The product type the dialog was opened for. Determines whether the
        /// Machine/User OS-requirement rules should be shown.
        /// </summary>
        private readonly SupportedProductTarget _productType;

        /// <summary>
        /// Number of architecture rows built by the last LoadAsync. A value of 1 enables
        /// CanSelectNone and is part of the single-ARM64 lock test.
        /// </summary>
        private int _architectureCount = 0;
        /// <summary>
        /// OR of every applicable architecture found by the last load, e.g. x64 | ARM64.
        /// OnOkExecute compares the final selection against it to detect an unchanged selection.
        /// </summary>
        private ApplicationRequirementArchitecture _defaultSupportedArchitectures;
        /// <summary>
        /// Machine only when the single-ARM64 IntuneApps case locks the Machine row; otherwise
        /// None.
        /// </summary>
        private OSRequirement _defaultOSRequirement;

        public override string FeatureUsageKey => "ApplicableArchitecture";

        /// <summary>
        /// The optional logger factory is handed straight to the base class.
        /// </summary>
        public ApplicableArchitectureViewModel(Product product, SupportedProductTarget productType, ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            _product = product;
            _productType = productType;

            // Initialize ApplicableArchitectures if null so we can write to it
            product.ApplicableArchitectures ??= new ApplicableArchitectures();

            // Capture initial state
            _selectedArchitectures = product.ApplicableArchitectures.GetApplicableArchitectures();
            // Both snapshots are taken once here and are not refreshed by LoadAsync, so every
            // reload re-seeds from the state at construction.
            _selectedOSRequirement = product.ApplicableArchitectures.GetOSRequirements();

            // Configure base properties
            ItemType = "OS requirements";
            // A null product name becomes an empty target rather than null.
            Target = product.Name ?? "";
            WindowTitle = "Select OS Requirements";
            Documentation = "https://rallatix.com/ui-doc-os-architecture-requirements";

            // Configure capabilities
            CanEnforce = false;
            CanRefresh = false;
            // LoadAsync overwrites this, setting it true only when exactly one architecture
            // applies.
            CanSelectNone = false;
            CanAdd = false;
            CanRemove = false;
            CanReset = false;

            // Configure columns
            ColumnConfig.Columns.Add(new Column { Header = "Requirement", DataField = "RequirementDisplay", StartingWidth = 250 });

            // Configure responsive sizing
            AutoSizeWidth(minWidth: 500, maxWidth: 800, padding: 50);

            // Sort by Architecture column
            View.SortDescriptions.Add(new SortDescription("Architecture", ListSortDirection.Ascending));
        }

        // ==================== PROPERTIES ====================

        /// <summary>
        /// Gets the currently selected architectures based on 'IsSelected' state.
        /// </summary>
        public List<ApplicationRequirementArchitecture> SelectedArchitectures =>
            Items.Cast<ApplicableArchitectureWrapper>()
                  .Where(x => x.IsSelected && x.SupportedArchitectures != ApplicationRequirementArchitecture.None)
                  .Select(x => x.SupportedArchitectures)
                  .ToList();

        /// <summary>
        /// Gets the currently selected OS requirements based on 'IsSelected' state.
        /// </summary>
        public List<OSRequirement> SelectedOSRequirement =>
            Items.Cast<ApplicableArchitectureWrapper>()
                  .Where(x => x.IsSelected && x.OSRequirement != OSRequirement.None)
                  .Select(x => x.OSRequirement)
                  .ToList();

        // ==================== HELPER METHODS ====================

        private void OnWrapperPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // Only IsSelected changes are handled; IsReadOnly and other property changes pass
            // through untouched.
            if (e.PropertyName == nameof(ApplicableArchitectureWrapper.IsSelected))
            {
                // A sender of any other type gives null, and every rule below then skips.
                var wrapper = sender as ApplicableArchitectureWrapper;
                // A read-only row cannot be cleared. The change is reverted with the handler
                // detached, so the revert does not run these rules a second time.
                if (wrapper != null && wrapper.IsReadOnly && !wrapper.IsSelected)
                {
                    wrapper.PropertyChanged -= OnWrapperPropertyChanged;
                    wrapper.IsSelected = true;
                    wrapper.PropertyChanged += OnWrapperPropertyChanged;
                    return;
                }

                // A locked ARM64 wrapper is deselected again while the User requirement is selected
                if (wrapper != null && wrapper.IsReadOnly && wrapper.IsSelected
                    && wrapper.SupportedArchitectures == ApplicationRequirementArchitecture.ARM64)
                {
                    // While User is selected, a locked ARM64 row that becomes selected is switched
                    // straight back off.
                    bool hasActiveUserRequirement = Items.Cast<ApplicableArchitectureWrapper>()
                        .Any(x => x.OSRequirement == OSRequirement.User && x.IsSelected);
                    if (hasActiveUserRequirement)
                    {
                        wrapper.PropertyChanged -= OnWrapperPropertyChanged;
                        wrapper.IsSelected = false;
                        wrapper.PropertyChanged += OnWrapperPropertyChanged;
                        return;
                    }
                }

                // Warning dialog when deviating from the product's default architecture
                if (wrapper != null
                    && wrapper.IsSelected
                    && wrapper.SupportedArchitectures != ApplicationRequirementArchitecture.None
                    && !wrapper.IsReadOnly)
                {
                    // The reference default is whatever SupportedArchitectures the product
                    // currently stores (OnOkExecute writes it), or None when the container is
                    // null.
                    var defaultArch = _product.ApplicableArchitectures?.SupportedArchitectures
                        ?? ApplicationRequirementArchitecture.None;

                    // Only apply the warning when a concrete default architecture is known.
                    // None (-- None --) and Unspecified both mean "no restriction" — never warn for those.
                    if (defaultArch != ApplicationRequirementArchitecture.None && defaultArch != ApplicationRequirementArchitecture.Unspecified
                        && !defaultArch.HasFlag(wrapper.SupportedArchitectures))
                    {
                        // Collect the active default architectures for a readable message
                        var defaultArchs = new List<string>();
                        // Builds readable names from the default's flags, e.g. a default of x86 |
                        // x64 gives "x86, x64".
                        if (defaultArch.HasFlag(ApplicationRequirementArchitecture.x86)) defaultArchs.Add("x86");
                        if (defaultArch.HasFlag(ApplicationRequirementArchitecture.x64)) defaultArchs.Add("x64");
                        if (defaultArch.HasFlag(ApplicationRequirementArchitecture.ARM64)) defaultArchs.Add("ARM64");

                        // If none of the three flags is set, the enum's own name is shown instead.
                        var defaultArchDisplay = defaultArchs.Any() ? string.Join(", ", defaultArchs) : defaultArch.ToString();

                        string message =
                            $"You have selected '{wrapper.Architecture}' which deviates from the default architecture selection for this product.\n\n" +
                            $"Default architecture(s): {defaultArchDisplay}\n\n" +
                            $"Do you want to continue with this selection?";

                        // Any result other than OK undoes the selection silently, leaving the row
                        // cleared.
                        var result = MessageDialogService.ShowWarning(message, "Architecture Selection Warning", MessageDialogButton.OKCancel);

                        if (result != MessageDialogResult.OK)
                        {
                            wrapper.PropertyChanged -= OnWrapperPropertyChanged;
                            wrapper.IsSelected = false;
                            wrapper.PropertyChanged += OnWrapperPropertyChanged;
                            return;
                        }
                    }
                }

                // Rule 1c: Prevent deselecting the last SupportedArchitecture selection
                if (wrapper != null
                    && !wrapper.IsSelected
                    && wrapper.SupportedArchitectures != ApplicationRequirementArchitecture.None)
                {
                    // The count is taken after the change. A count of 0 means this was the last
                    // selected architecture, so the row is reselected. OS requirement rows do not
                    // count toward this.
                    int selectedArchCount = Items.Cast<ApplicableArchitectureWrapper>()
                        .Count(x => x.IsSelected && x.SupportedArchitectures != ApplicationRequirementArchitecture.None);
                    if (selectedArchCount == 0)
                    {
                        wrapper.PropertyChanged -= OnWrapperPropertyChanged;
                        wrapper.IsSelected = true;
                        wrapper.PropertyChanged += OnWrapperPropertyChanged;
                        return;
                    }
                }

                // Mutual exclusion within the OSRequirement rules: only one selected at a time
                if (wrapper != null
                    && wrapper.IsSelected
                    && wrapper.OSRequirement != OSRequirement.None)
                {
                    // Clears every other OS requirement row with the handler detached. Their own
                    // deselection rules therefore do not run; for example, switching from User to
                    // Machine skips the User-deselected unlock below, and the Machine branch
                    // unlocks ARM64 instead.
                    foreach (var otherWrapper in Items.Cast<ApplicableArchitectureWrapper>())
                    {
                        if (otherWrapper == wrapper) continue;
                        if (otherWrapper.OSRequirement == OSRequirement.None) continue;

                        if (otherWrapper.IsSelected)
                        {
                            otherWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                            otherWrapper.IsSelected = false;
                            otherWrapper.PropertyChanged += OnWrapperPropertyChanged;
                        }
                    }

                    // If User is selected, ARM64 is deselected and locked.
                    if (wrapper.OSRequirement == OSRequirement.User)
                    {
                        // ARM64 rows are cleared and locked silently, bypassing the last-selection
                        // guard above. That is why the remaining architectures are checked next.
                        foreach (var archWrapper in Items.Cast<ApplicableArchitectureWrapper>().ToList())
                        {
                            if (archWrapper.SupportedArchitectures != ApplicationRequirementArchitecture.ARM64) continue;
                            archWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                            archWrapper.IsSelected = false;
                            archWrapper.IsReadOnly = true;
                            archWrapper.PropertyChanged += OnWrapperPropertyChanged;
                        }

                        // The non-ARM64 architecture rows that must keep at least one selection
                        // once ARM64 is forced off.
                        var otherArchs = Items.Cast<ApplicableArchitectureWrapper>()
                            .Where(x => x.SupportedArchitectures != ApplicationRequirementArchitecture.None
                                     && x.SupportedArchitectures != ApplicationRequirementArchitecture.ARM64)
                            .ToList();

                        // If none of the remaining architectures are checked, check them all
                        if (!otherArchs.Any(x => x.IsSelected))
                        {
                            // If ARM64 was the only selected architecture, every other
                            // architecture becomes selected, so the selection never ends up empty.
                            foreach (var archWrapper in otherArchs)
                            {
                                archWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                                archWrapper.IsSelected = true;
                                archWrapper.PropertyChanged += OnWrapperPropertyChanged;
                            }
                        }
                    }
                    // If Machine is selected, unlock ARM64 unless it is the only applicable architecture
                    else if (wrapper.OSRequirement == OSRequirement.Machine)
                    {
                        // ARM64 stays locked under Machine only when it is the sole architecture
                        // row; otherwise a locked ARM64 row is unlocked without changing its
                        // selection.
                        int applicableArchCount = Items.Cast<ApplicableArchitectureWrapper>()
                            .Count(x => x.SupportedArchitectures != ApplicationRequirementArchitecture.None);
                        bool allArchitecturesArePureARM = applicableArchCount == 1
                            && Items.Cast<ApplicableArchitectureWrapper>()
                                .All(x => x.SupportedArchitectures == ApplicationRequirementArchitecture.None
                                       || x.SupportedArchitectures == ApplicationRequirementArchitecture.ARM64);

                        foreach (var archWrapper in Items.Cast<ApplicableArchitectureWrapper>())
                        {
                            if (archWrapper.SupportedArchitectures == ApplicationRequirementArchitecture.ARM64
                                && archWrapper.IsReadOnly && !allArchitecturesArePureARM)
                            {
                                archWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                                archWrapper.IsReadOnly = false;
                                archWrapper.PropertyChanged += OnWrapperPropertyChanged;
                            }
                        }
                    }
                }

                // When the User requirement is deselected, immediately unlock any ARM64 wrapper
                // so the user can freely toggle it.
                if (wrapper != null
                    && !wrapper.IsSelected
                    && wrapper.OSRequirement == OSRequirement.User)
                {
                    // Deselecting User only unlocks ARM64 rows; they stay deselected until the
                    // user checks them.
                    foreach (var archWrapper in Items.Cast<ApplicableArchitectureWrapper>())
                    {
                        if (archWrapper.SupportedArchitectures != ApplicationRequirementArchitecture.ARM64) continue;

                        archWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                        archWrapper.IsReadOnly = false;
                        archWrapper.PropertyChanged += OnWrapperPropertyChanged;
                    }
                }
            }
        }

        /// <summary>
        /// Case-insensitive substring match on the architecture text or the OS requirement text; a
        /// blank filter shows every row. For example, "arm" matches the ARM64 row.
        /// </summary>
        protected override bool ItemFilterCheck(ApplicableArchitectureWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter)) return true;

            // The filter is lower-cased once here and compared against each row's lower-cased
            // text.
            var filter = Filter.ToLower();
            return (!string.IsNullOrWhiteSpace(item.Architecture) && item.Architecture.ToLower().Contains(filter)) ||
                   (!string.IsNullOrWhiteSpace(item.OSRequirementDisplay) && item.OSRequirementDisplay.ToLower().Contains(filter));
        }

        /// <summary>
        /// Loads applicable architectures.
        /// </summary>
        public override async Task LoadAsync()
        {
            // IsLoading stays true while the rows are built and is cleared at the end.
            IsLoading = true;

            // Resets the rows and every accumulated value so a repeated load starts from scratch
            // instead of adding to the previous counts and flags.
            Items.Clear();
            _architectureCount = 0;
            _defaultSupportedArchitectures = ApplicationRequirementArchitecture.None;
            _defaultOSRequirement = OSRequirement.None;
            // When no architecture was stored, every applicable row starts selected.
            bool noneSelectedBefore = !_selectedArchitectures.Any();

            // Candidate architectures: every concrete architecture except None, Both and Unspecified.
            var targetArchs = Enum.GetValues(typeof(ApplicationRequirementArchitecture))
                .Cast<ApplicationRequirementArchitecture>()
                .Where(a => a != ApplicationRequirementArchitecture.None
                         && a != ApplicationRequirementArchitecture.Both
                         && a != ApplicationRequirementArchitecture.Unspecified)
                .ToList();

            // Each candidate is decided by the first source that gives a concrete value, in this
            // order: defined architectures, a user override, the WinGet name or include-rule
            // inference, then the SQL search target. None and Unspecified count as not concrete at every
            // step.
            ApplicationRequirementArchitecture? userHasOverridenArchitecture = _product.ApplicableArchitectures?.RequirementArchitecture;

            // Determine the winget support architecture based on the product name & fallback to the include rule
            var inferredWingetArchitecture = _product is WinGetProduct
                    ? AlroRex.Utilities.SupportedProductHandler.InferWinGetProductArchitecture(_product.Name)
                    : ApplicableArchitectures.InferArchitectureFromString(_product.IncludeRule, isDetection: false);

            // Determine the inferred architecture requirement from the SQL search target.
            var inferredSqlArchitecture = ApplicableArchitectures.InferArchitectureFromSQLSearchTarget(_product.SqlSearchTarget);

            // Defined applicable architecture to apply as if defined.
            var definedArchitecture = _product.ApplicableArchitectures?.DefinedApplicableArchitectures;

            // For each candidate, canApply decides whether it gets a row, and isReadOnly whether
            // that row is locked.
            foreach (var architecture in targetArchs)
            {
                bool canApply = false;
                bool isReadOnly = false;

                // Use the defined applicable architectures first.
                if (definedArchitecture != null && definedArchitecture != ApplicationRequirementArchitecture.None && definedArchitecture != ApplicationRequirementArchitecture.Unspecified)
                {
                    // Defined architectures are tested flag by flag. A definition of x64 | ARM64
                    // gives rows for x64 and ARM64 but not x86, and none of them locked.
                    canApply = ((ApplicationRequirementArchitecture)definedArchitecture).HasFlag(architecture);
                }
                // Check if user has overridden the architecture
                else if (userHasOverridenArchitecture != null && userHasOverridenArchitecture != ApplicationRequirementArchitecture.None && userHasOverridenArchitecture != ApplicationRequirementArchitecture.Unspecified)
                {
                    // An override is compared by equality, so only the architecture equal to it
                    // gets a row, and that row is locked and, through isReadOnly, selected.
                    canApply = architecture == userHasOverridenArchitecture;
                    isReadOnly = true;
                }
                else
                {
                    // The inference implies newer architectures too. An inferred x86 gives rows
                    // for x86, x64 and ARM64; x64 gives x64 and ARM64; ARM64 gives only ARM64.
                    switch (inferredWingetArchitecture)
                    {
                        case ApplicationRequirementArchitecture.None:
                        case ApplicationRequirementArchitecture.Unspecified: break;
                        default:
                            switch (architecture)
                            {
                                case ApplicationRequirementArchitecture.x86:
                                    canApply = inferredWingetArchitecture == ApplicationRequirementArchitecture.x86;
                                    break;
                                case ApplicationRequirementArchitecture.x64:
                                    canApply = inferredWingetArchitecture == ApplicationRequirementArchitecture.x86
                                        || inferredWingetArchitecture == ApplicationRequirementArchitecture.x64;
                                    break;
                                case ApplicationRequirementArchitecture.ARM64:
                                    canApply = inferredWingetArchitecture == ApplicationRequirementArchitecture.x86
                                        || inferredWingetArchitecture == ApplicationRequirementArchitecture.x64
                                        || inferredWingetArchitecture == ApplicationRequirementArchitecture.ARM64;
                                    break;
                            }
                            break;
                    }

                    // Evaluate the SQL search target only when the inferred architecture is not concrete.
                    if (inferredWingetArchitecture == ApplicationRequirementArchitecture.None
                        || inferredWingetArchitecture == ApplicationRequirementArchitecture.Unspecified)
                    {
                        // Reached only when the name or include-rule inference is not concrete.
                        // The same ladder applies to the SQL result, and a missing architecture
                        // there makes every candidate applicable.
                        switch (inferredSqlArchitecture)
                        {
                            case ApplicationRequirementArchitecture.None:
                            case ApplicationRequirementArchitecture.Unspecified:
                                canApply = true; // If the query doesn't explicitly mention an architecture, any is available.
                                break;
                            default:
                                switch (architecture)
                                {
                                    case ApplicationRequirementArchitecture.x86:
                                        canApply = inferredSqlArchitecture == ApplicationRequirementArchitecture.x86;
                                        break;
                                    case ApplicationRequirementArchitecture.x64:
                                        canApply = inferredSqlArchitecture == ApplicationRequirementArchitecture.x86 || inferredSqlArchitecture == ApplicationRequirementArchitecture.x64;
                                        break;
                                    case ApplicationRequirementArchitecture.ARM64:
                                        canApply = inferredSqlArchitecture == ApplicationRequirementArchitecture.x86 || inferredSqlArchitecture == ApplicationRequirementArchitecture.x64 || inferredSqlArchitecture == ApplicationRequirementArchitecture.ARM64;
                                        break;
                                }
                                break;
                        }
                    }
                }
                // Candidates that do not apply get no row at all, so they cannot be selected.
                if (canApply)
                {
                    _architectureCount += 1;
                    // Accumulates the default mask that OnOkExecute compares against.
                    _defaultSupportedArchitectures |= architecture;

                    var item = new ApplicableArchitectures
                    {
                        SupportedArchitectures = architecture
                    };

                    var wrapper = new ApplicableArchitectureWrapper(item);
                    wrapper.PropertyChanged += OnWrapperPropertyChanged;

                    // Selected when the row is a locked override, when nothing was stored before,
                    // or when it was stored. The handler is attached before IsSelected and
                    // IsReadOnly are set, so these assignments go through OnWrapperPropertyChanged
                    // like user clicks.
                    bool isSelected = isReadOnly || (noneSelectedBefore && canApply) || _selectedArchitectures.Contains(architecture);
                    wrapper.IsSelected = isSelected;
                    wrapper.IsReadOnly = isReadOnly;

                    Items.Add(wrapper);
                }
            }

            // Lock selection if applicable with ARM
            bool architectureIsSingleARM = _architectureCount == 1 && Items.Cast<ApplicableArchitectureWrapper>().All(x => x.SupportedArchitectures == ApplicationRequirementArchitecture.ARM64);
            // When ARM64 is the only applicable architecture, its row is forced selected and
            // locked, with the handler detached.
            if (architectureIsSingleARM)
            {
                // Keep the only applicable architecture selected and locked.
                var armWrapper = Items.Cast<ApplicableArchitectureWrapper>().FirstOrDefault(x => x.SupportedArchitectures == ApplicationRequirementArchitecture.ARM64);
                if (armWrapper != null)
                {
                    armWrapper.PropertyChanged -= OnWrapperPropertyChanged;
                    armWrapper.IsReadOnly = true;
                    armWrapper.IsSelected = true;
                    armWrapper.PropertyChanged += OnWrapperPropertyChanged;
                }
            }

            // Selecting none is only offered when exactly one architecture row exists.
            CanSelectNone = _architectureCount == 1;

            // Build machine only & user only options.
            if (_productType == SupportedProductTarget.IntuneApps)
            {
                // The User and Machine rows exist only for IntuneApps; other product types show
                // architecture rows only.
                var machineOption = new ApplicableArchitectures { OSRequirement = OSRequirement.Machine };
                var machineWrapper = new ApplicableArchitectureWrapper(machineOption);

                var userOption = new ApplicableArchitectures { OSRequirement = OSRequirement.User };

                // In the single-ARM64 case only a locked, selected Machine row is added. The
                // default OS requirement becomes Machine, so confirming unchanged state clears
                // both stored values.
                if (architectureIsSingleARM)
                {
                    // Lock arch selection to ARM only to machine-only requirement.
                    machineWrapper.PropertyChanged += OnWrapperPropertyChanged;
                    machineWrapper.IsSelected = true;
                    machineWrapper.IsReadOnly = true;
                    Items.Add(machineWrapper);
                    _defaultOSRequirement = OSRequirement.Machine;
                }
                else
                {
                    // User is added before Machine, each seeded from the snapshot. Because the
                    // handler is already attached, a stored User selection runs the User rule
                    // here, clearing and locking the ARM64 row added earlier.
                    var userWrapper = new ApplicableArchitectureWrapper(userOption);
                    userWrapper.PropertyChanged += OnWrapperPropertyChanged;
                    userWrapper.IsSelected = _selectedOSRequirement.Contains(OSRequirement.User);
                    Items.Add(userWrapper);

                    machineWrapper.PropertyChanged += OnWrapperPropertyChanged;
                    machineWrapper.IsSelected = _selectedOSRequirement.Contains(OSRequirement.Machine);
                    Items.Add(machineWrapper);
                }
            }

            IsLoading = false;
            // No asynchronous work is done; the task completes synchronously.
            await Task.CompletedTask;
        }

        // ==================== OVERRIDES ====================

        protected override void OnOkExecute()
        {
            // Factor out the selected wrappers once
            var selectedArchs = SelectedArchitectures;
            // Both lists are computed from the current rows once and reused below.
            var selectedOSReqs = SelectedOSRequirement;

            if (_product.ApplicableArchitectures != null)
            {
                var resultArch = ApplicationRequirementArchitecture.None;
                // Combines the selections into one flag value, e.g. x86 and x64 selected give x86
                // | x64.
                foreach (var arch in selectedArchs)
                    resultArch |= arch;

                var resultOS = OSRequirement.None;
                foreach (var os in selectedOSReqs)
                    resultOS |= os;

                // If user's selection exactly matches the loaded default, treat the product as uncustomized: clear stored requirement 
                // so the IsCustomized badge logic sees None and the Export pathway won't emit ApplicableArchitecture rules.
                if (resultArch == _defaultSupportedArchitectures && resultOS == _defaultOSRequirement)
                {
                    _uiLogger?.LogDebug(
                        $"{nameof(ApplicableArchitectureViewModel)}: " +
                        $"selection for '{_product.Name}' matches the default " +
                        $"(architectures={_defaultSupportedArchitectures}, osRequirement={_defaultOSRequirement}); " +
                        "clearing the stored architecture requirement so the product is treated as not customized.");
                    // Example: applicable x64 | ARM64, both still selected and no OS row selected
                    // (default None). The selection matches the default, so both stored values
                    // become None.
                    resultArch = ApplicationRequirementArchitecture.None;
                    resultOS = OSRequirement.None;
                }

                _product.ApplicableArchitectures.SupportedArchitectures = resultArch;
                _product.ApplicableArchitectures.OSRequirement = resultOS;
            }

            // The base OK handling runs only after the product has been updated.
            base.OnOkExecute();
        }
    }
}
