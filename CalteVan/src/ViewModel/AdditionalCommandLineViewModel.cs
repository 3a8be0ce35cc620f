using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.UIResources;
using System;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using TordeNia;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// A product's command line: the arguments added to its install command, the override of the
    /// whole command line (custom products, whose default comes from the catalog), the self-updater
    /// switch and the product's logging options. The dialog and the configuration wizard's command
    /// line tab read the values back when they save.
    /// </summary>
    public class AdditionalCommandLineViewModel : ViewModelBase
    {
        private readonly IPackageRepository _packageRepository;
        private readonly Product _product;
        private readonly ProductType _productType;
        private readonly bool _finalizeCommandLineOnSave;
        private string _additionalArguments;
        private string _commandLineOverride;
        private string _defaultCommandLine;
        private bool _isDisableSelfUpdaterEnabled;
        private bool _isLoggingSectionExpanded;
        private bool _isSelfUpdaterSectionExpanded;

        public override string FeatureUsageKey => "AdditionalCommandLine";

        public AdditionalCommandLineViewModel(IPackageRepository packageRepository, Product product, ProductType productType,
            bool useProgramData, IValidationService validationService, IMessageDialogService messageDialogService = null,
            IProgressService progressService = null, ILoggerFactory loggerFactory = null, bool finalizeCommandLineOnSave = false)
            : base(loggerFactory)
        {
            _packageRepository = packageRepository;
            _product = product ?? throw new ArgumentNullException(nameof(product));
            _productType = productType;
            _finalizeCommandLineOnSave = finalizeCommandLineOnSave;
            ValidationService = validationService;
            MessageDialogService = messageDialogService;
            ProgressService = progressService;
            Title = "Command Line - " + product.Name;

            RightClickOptions rco = product.RightClickOptions ?? new RightClickOptions();
            _additionalArguments = rco.AdditionalArg ?? string.Empty;
            _commandLineOverride = rco.CommandLineOverride ?? string.Empty;
            _isDisableSelfUpdaterEnabled = rco.IsDisableSelfUpdaterEnabled;
            SupportsSelfUpdater = product.SelfUpdaterActions?.Any() == true;
            SupportsCommandLineOverride = IsCustomProduct(productType);
            LoggingViewModel = new ManageLoggingOptionsViewModel(rco.LoggingOptions ?? new LoggingOptions(), useProgramData, validationService);

            OkCommand = new DelegateCommand(OnOk);
            CancelCommand = new DelegateCommand(() => DialogResult = false);
            ResetCommandLineCommand = new DelegateCommand(() => CommandLineOverride = DefaultCommandLine ?? string.Empty);
        }

        public ICommand OkCommand { get; }

        public ICommand CancelCommand { get; }

        public ICommand ResetCommandLineCommand { get; }

        public ManageLoggingOptionsViewModel LoggingViewModel { get; }

        public bool SupportsSelfUpdater { get; }

        /// <summary>Only a custom product's whole command line can be overridden.</summary>
        public bool SupportsCommandLineOverride { get; }

        public string AdditionalArguments
        {
            get => _additionalArguments;
            set => SetProperty(ref _additionalArguments, value ?? string.Empty);
        }

        public string CommandLineOverride
        {
            get => _commandLineOverride;
            set => SetProperty(ref _commandLineOverride, value ?? string.Empty);
        }

        /// <summary>The command line the catalog gives the custom product, read in LoadAsync.</summary>
        public string DefaultCommandLine
        {
            get => _defaultCommandLine;
            private set => SetProperty(ref _defaultCommandLine, value);
        }

        public bool IsDisableSelfUpdaterEnabled
        {
            get => _isDisableSelfUpdaterEnabled;
            set => SetProperty(ref _isDisableSelfUpdaterEnabled, value);
        }

        public bool IsLoggingSectionExpanded
        {
            get => _isLoggingSectionExpanded;
            set => SetProperty(ref _isLoggingSectionExpanded, value);
        }

        public bool IsSelfUpdaterSectionExpanded
        {
            get => _isSelfUpdaterSectionExpanded;
            set => SetProperty(ref _isSelfUpdaterSectionExpanded, value);
        }

        /// <summary>
        /// Reads the custom product's default command line from the catalog and shows it as the
        /// override when none is stored.
        /// </summary>
        public override async Task LoadAsync()
        {
            if (!SupportsCommandLineOverride || _packageRepository is null || _product.ProductId is null)
            {
                return;
            }

            string defaultCommandLine = await ExecuteConfigApiCallAsync(
                () => _packageRepository.GetCustomProductCommandLine(_product.ProductId.Value.ToString()),
                "reading the default command line", "Command Line").ConfigureAwait(true);
            DefaultCommandLine = defaultCommandLine ?? string.Empty;
            if (string.IsNullOrWhiteSpace(CommandLineOverride))
            {
                CommandLineOverride = DefaultCommandLine;
            }
        }

        /// <summary>
        /// An override that is blank or the same as the default is stored as empty, so the product
        /// keeps following the catalog's command line.
        /// </summary>
        public void FinalizeCommandLineOverride()
        {
            string value = (CommandLineOverride ?? string.Empty).Trim();
            if (value.Length == 0 || string.Equals(value, (DefaultCommandLine ?? string.Empty).Trim(), StringComparison.Ordinal))
            {
                value = string.Empty;
            }

            CommandLineOverride = value;
        }

        private void OnOk()
        {
            // The wizard's tab is finalized by the wizard when it saves; the dialog does it here.
            if (!_finalizeCommandLineOnSave)
            {
                FinalizeCommandLineOverride();
            }

            DialogResult = true;
        }

        private static bool IsCustomProduct(ProductType productType)
        {
            return productType == ProductType.ConfigMgrCustomApp || productType == ProductType.IntuneCustomApp
                || productType == ProductType.IntuneCustomUpdate || productType == ProductType.WsusCustomUpdate;
        }
    }
}
