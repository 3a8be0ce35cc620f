/*
 * Drives a dialog that lets the user override Intune publishing options for one product by editing
 * a clone of that product's options, wrapped in a PublishingOptionsWrapper. The constructor clones
 * the passed options and subscribes to the wrapper's PropertyChanged and ErrorsChanged events. It
 * then builds the child control view model from the factory. Each edit re-evaluates IsCustomized
 * and the Reset command, and each change in validation errors re-evaluates whether OK is allowed.
 * Reset copies the global values into the wrapper, while OK copies the wrapper's values back into
 * the caller's object and sets DialogResult to true. Cancel only sets DialogResult to false,
 * leaving the caller's object as it was.
 */
using System;
using System.ComponentModel;
using System.Windows.Input;
using static PelbeFen.Enums;
using TordeNia.Intune;
using CalteVan.DI;
using CalteVan.UIResources;
using CalteVan.Wrapper.Intune;

namespace CalteVan.ViewModel.Intune
{
    public class IntuneAppOptionsViewModel : ViewModelBase
    {
        /// <summary>
        /// The caller's own options object; it is written only in OnOkExecute, so nothing the user
        /// edits reaches it unless OK is executed.
        /// </summary>
        private readonly PublishingOptions _originalPublishingSettings;
        /// <summary>
        /// Baseline for both the IsCustomized comparison and the values Reset restores; this class
        /// only reads it.
        /// </summary>
        private readonly PublishingOptions _globalOptions;
        private readonly SupportedProductTarget _productType;
        /// <summary>
        /// The editable copy bound to the dialog; the event handlers are attached to the instance
        /// created in the constructor.
        /// </summary>
        private PublishingOptionsWrapper _datasourcePublishingSettings;
        private IntuneAppOptionsControlViewModel _appOptionsControlViewModel;

        public override string FeatureUsageKey => "IntuneAppOptions";

        public IntuneAppOptionsViewModel(string productName, SupportedProductTarget productType, PublishingOptions appOptions, PublishingOptions globalOptions, ISubFormFactory subFormFactory)
            : base(null)
        {
            _productType = productType;
            // Both option arguments are checked before any command or clone is created, so a null
            // argument throws ArgumentNullException before appOptions.Clone() at the wrapper
            // creation could be reached.
            _originalPublishingSettings = appOptions ?? throw new ArgumentNullException(nameof(appOptions));
            _globalOptions = globalOptions ?? throw new ArgumentNullException(nameof(globalOptions));
            WindowTitle = "Override options for " + productName;
            OkCommand = new DelegateCommand(OnOkExecute, CanOkExecute);
            // No values are copied here, so cancelling discards the clone and the caller's object
            // keeps its values.
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            // Reset is enabled only while IsCustomized is true;
            // DatasourcePublishingSettingsOnPropertyChanged asks the command to re-query this
            // after every edit.
            ResetCommand = new DelegateCommand(OnResetExecute, () => IsCustomized);

            // Editing a clone keeps changes away from the caller's object until OK copies them
            // back field by field.
            _datasourcePublishingSettings = new PublishingOptionsWrapper(appOptions.Clone());
            _datasourcePublishingSettings.PropertyChanged += DatasourcePublishingSettingsOnPropertyChanged;
            _datasourcePublishingSettings.ErrorsChanged += DatasourcePublishingSettingsOnErrorsChanged;

            // The child view model receives the same wrapper instance, so its edits raise the
            // events subscribed just above; the two flags say whether the target is IntuneApps or
            // IntuneUpdates.
            _appOptionsControlViewModel = subFormFactory.CreateIntuneAppOptionsControlViewModel(_datasourcePublishingSettings, this,
                false, _productType == SupportedProductTarget.IntuneApps, _productType == SupportedProductTarget.IntuneUpdates);

            // Raises change notifications for the two target flags so bindings read them once
            // construction has set _productType.
            RaisePropertyChanged(nameof(IsIntuneAppsTarget));
            RaisePropertyChanged(nameof(IsIntuneUpdatesTarget));
        }

        public string WindowTitle { get; }

        public PublishingOptionsWrapper PublishingOptions
        {
            get => _datasourcePublishingSettings;
            private set => SetProperty(ref _datasourcePublishingSettings, value);
        }

        public IntuneAppOptionsControlViewModel AppOptionsControlViewModel => _appOptionsControlViewModel;

        public bool IsIntuneAppsTarget => _productType == SupportedProductTarget.IntuneApps;

        public bool IsIntuneUpdatesTarget => _productType == SupportedProductTarget.IntuneUpdates;

        /// <summary>
        /// Compares only the settings group that matches the target, e.g. for IntuneApps a model
        /// whose app settings equal the global ones is not customized even if its update settings
        /// differ; any other target yields false, which keeps Reset disabled.
        /// </summary>
        public bool IsCustomized
        {
            get
            {
                switch (_productType)
                {
                    case SupportedProductTarget.IntuneApps:
                        return !_globalOptions.AppSettingsEqual(_datasourcePublishingSettings.Model);
                    case SupportedProductTarget.IntuneUpdates:
                        return !_globalOptions.UpdateSettingsEqual(_datasourcePublishingSettings.Model);
                    default:
                        return false;
                }
            }
        }

        public ICommand OkCommand { get; }

        public ICommand CancelCommand { get; }

        public ICommand ResetCommand { get; }

        /// <summary>
        /// Any property change in the wrapper may alter the comparison with the global options, so
        /// both the IsCustomized binding and Reset's availability are refreshed.
        /// </summary>
        private void DatasourcePublishingSettingsOnPropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            RaisePropertyChanged(nameof(IsCustomized));
            ((DelegateCommand)ResetCommand).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// OK's availability depends on HasErrors, so it is re-queried whenever the wrapper's
        /// validation errors change.
        /// </summary>
        private void DatasourcePublishingSettingsOnErrorsChanged(object sender, DataErrorsChangedEventArgs e)
        {
            ((DelegateCommand)OkCommand).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// OK stays disabled while the wrapper reports any validation error.
        /// </summary>
        private bool CanOkExecute()
        {
            return !PublishingOptions.HasErrors;
        }

        /// <summary>
        /// Copies every listed field from the global options regardless of target, each through the
        /// wrapper's setters. Each of those sets can raise PropertyChanged and so refresh
        /// IsCustomized and Reset along the way.
        /// </summary>
        private void OnResetExecute()
        {
            PublishingOptions.AllowAvailableUninstall = _globalOptions.AllowAvailableUninstall;
            PublishingOptions.CodeSigningCertificateStoreName = _globalOptions.CodeSigningCertificateStoreName;
            PublishingOptions.CodeSigningCertificateThumbprint = _globalOptions.CodeSigningCertificateThumbprint;
            PublishingOptions.CopyAssignments = _globalOptions.CopyAssignments;
            PublishingOptions.CopyRequirements = _globalOptions.CopyRequirements;
            PublishingOptions.DeleteApplications = _globalOptions.DeleteApplications;
            PublishingOptions.DeleteAssignments = _globalOptions.DeleteAssignments;
            PublishingOptions.DeleteUpdates = _globalOptions.DeleteUpdates;
            PublishingOptions.SignDetectionScripts = _globalOptions.SignDetectionScripts;
            PublishingOptions.UpdateAppDependencies = _globalOptions.UpdateAppDependencies;
            PublishingOptions.UpdateEspAssociation = _globalOptions.UpdateEspAssociation;
            PublishingOptions.UpdateRetentionRange = _globalOptions.UpdateRetentionRange;
            PublishingOptions.ApplicationRetentionRange = _globalOptions.ApplicationRetentionRange;
            PublishingOptions.MaxRunTime = _globalOptions.MaxRunTime;
            PublishingOptions.DelayApplications = _globalOptions.DelayApplications;
            PublishingOptions.ApplicationDelayRange = _globalOptions.ApplicationDelayRange;
            PublishingOptions.DelayUpdates = _globalOptions.DelayUpdates;
            PublishingOptions.UpdateDelayRange = _globalOptions.UpdateDelayRange;

            // Per-target variants of the assignment and requirement copy flags and the assignment
            // delete flag, restored alongside the combined flags above.
            PublishingOptions.CopyAssignmentsApplications = _globalOptions.CopyAssignmentsApplications;
            PublishingOptions.CopyAssignmentsUpdates = _globalOptions.CopyAssignmentsUpdates;
            PublishingOptions.CopyRequirementsApplications = _globalOptions.CopyRequirementsApplications;
            PublishingOptions.CopyRequirementsUpdates = _globalOptions.CopyRequirementsUpdates;
            PublishingOptions.DeleteAssignmentsApplications = _globalOptions.DeleteAssignmentsApplications;
            PublishingOptions.DeleteAssignmentsUpdates = _globalOptions.DeleteAssignmentsUpdates;

            // Per-target dependency copy flags, restored in addition to UpdateAppDependencies.
            PublishingOptions.CopyDependenciesApplications = _globalOptions.CopyDependenciesApplications;
            PublishingOptions.CopyDependenciesUpdates = _globalOptions.CopyDependenciesUpdates;
        }

        /// <summary>
        /// Writes the edited values into the caller's existing object instead of replacing it, so
        /// anyone holding that reference sees the result; only the fields listed here are carried
        /// back, matching the list in OnResetExecute.
        /// </summary>
        private void OnOkExecute()
        {
            _originalPublishingSettings.AllowAvailableUninstall = PublishingOptions.AllowAvailableUninstall;
            _originalPublishingSettings.CodeSigningCertificateStoreName = PublishingOptions.CodeSigningCertificateStoreName;
            _originalPublishingSettings.CodeSigningCertificateThumbprint = PublishingOptions.CodeSigningCertificateThumbprint;
            _originalPublishingSettings.CopyAssignments = PublishingOptions.CopyAssignments;
            _originalPublishingSettings.CopyRequirements = PublishingOptions.CopyRequirements;
            _originalPublishingSettings.DeleteApplications = PublishingOptions.DeleteApplications;
            _originalPublishingSettings.DeleteAssignments = PublishingOptions.DeleteAssignments;
            _originalPublishingSettings.DeleteUpdates = PublishingOptions.DeleteUpdates;
            _originalPublishingSettings.SignDetectionScripts = PublishingOptions.SignDetectionScripts;
            _originalPublishingSettings.UpdateAppDependencies = PublishingOptions.UpdateAppDependencies;
            _originalPublishingSettings.UpdateEspAssociation = PublishingOptions.UpdateEspAssociation;
            _originalPublishingSettings.UpdateRetentionRange = PublishingOptions.UpdateRetentionRange;
            _originalPublishingSettings.ApplicationRetentionRange = PublishingOptions.ApplicationRetentionRange;
            _originalPublishingSettings.MaxRunTime = PublishingOptions.MaxRunTime;
            _originalPublishingSettings.DelayApplications = PublishingOptions.DelayApplications;
            _originalPublishingSettings.ApplicationDelayRange = PublishingOptions.ApplicationDelayRange;
            _originalPublishingSettings.DelayUpdates = PublishingOptions.DelayUpdates;
            _originalPublishingSettings.UpdateDelayRange = PublishingOptions.UpdateDelayRange;

            // Per-target copy and delete flags, written back the same way as the combined ones.
            _originalPublishingSettings.CopyAssignmentsApplications = PublishingOptions.CopyAssignmentsApplications;
            _originalPublishingSettings.CopyAssignmentsUpdates = PublishingOptions.CopyAssignmentsUpdates;
            _originalPublishingSettings.CopyRequirementsApplications = PublishingOptions.CopyRequirementsApplications;
            _originalPublishingSettings.CopyRequirementsUpdates = PublishingOptions.CopyRequirementsUpdates;
            _originalPublishingSettings.DeleteAssignmentsApplications = PublishingOptions.DeleteAssignmentsApplications;
            _originalPublishingSettings.DeleteAssignmentsUpdates = PublishingOptions.DeleteAssignmentsUpdates;

            _originalPublishingSettings.CopyDependenciesApplications = PublishingOptions.CopyDependenciesApplications;
            _originalPublishingSettings.CopyDependenciesUpdates = PublishingOptions.CopyDependenciesUpdates;

            // Marks the dialog as accepted only after every field has been copied back.
            DialogResult = true;
        }
    }
}
