using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows.Input;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Base of the bulk extraction dialogs: lists the applications given, lets the user pick the
    /// output folder (a UNC path when the service runs on another machine) and extracts the selected
    /// ones on OK, each into its own subfolder, showing a summary at the end.
    /// </summary>
    /// <typeparam name="TItem">The dialog's row, which carries the extraction status.</typeparam>
    /// <typeparam name="TSource">The application the row is made from.</typeparam>
    public abstract class ExtractPackageViewModelBase<TItem, TSource> : PickerDialogViewModelBase<TItem>
        where TItem : IExtractable
    {
        private const string OutputCategory = "Extraction";

        protected readonly IProgressService _progressService;
        protected readonly IHeartbeatClient _heartbeatClient;
        private readonly List<TSource> _applications;
        private string _outputFolder;
        private string _outputFolderTooltip;

        protected ExtractPackageViewModelBase(
            List<TSource> applications,
            IValidationService validationService,
            IProgressService progressService,
            IHeartbeatClient heartbeatClient,
            string windowTitle,
            string itemType,
            string documentation)
            : base(null)
        {
            _applications = applications ?? new List<TSource>();
            _progressService = progressService;
            _heartbeatClient = heartbeatClient;
            ValidationService = validationService;
            WindowTitle = windowTitle;
            ItemType = itemType;
            Documentation = documentation;
            OkButtonText = "Extract";
        }

        /// <summary>The folder that the content is extracted to, one subfolder per application.</summary>
        public string OutputFolder
        {
            get => _outputFolder;
            set
            {
                if (SetProperty(ref _outputFolder, value))
                {
                    ValidateOutputFolder();
                }
            }
        }

        public string OutputFolderTooltip
        {
            get => _outputFolderTooltip;
            private set => SetProperty(ref _outputFolderTooltip, value);
        }

        /// <summary>Whether an error stops the extraction (the output folder).</summary>
        public bool HasBlockingError => _validationErrors.Any(e => e.Severity == ValidationSeverity.Error);

        public ICommand BrowseCommand { get; private set; }

        /// <summary>Whether the output folder must be a UNC path (the service runs elsewhere).</summary>
        protected abstract bool RequireUncPath { get; }

        protected abstract string GetBrowseDialogTitle();
        protected abstract string GetDefaultOutputFolder();
        protected abstract string GetProgressTitle();
        protected abstract string GetSuccessTooltip(string fullPath);
        protected abstract string GetSummaryMessagePrefix();
        protected abstract string GetSummaryTitle();

        /// <summary>Adds a row for each application.</summary>
        protected abstract void LoadApplications(List<TSource> applications);

        /// <summary>Extracts the selected rows into <see cref="OutputFolder"/>, setting each row's status.</summary>
        protected abstract Task PerformExtractionAsync();

        /// <summary>Creates the dialog's commands; the subclass calls it from its constructor.</summary>
        protected void InitializeCommands()
        {
            BrowseCommand = new DelegateCommand(BrowseOutputFolder, () => !IsLoading);
        }

        public override Task LoadAsync()
        {
            Items.Clear();
            LoadApplications(_applications);
            OutputFolder = GetDefaultOutputFolder();
            return Task.CompletedTask;
        }

        /// <summary>OK is possible with an output folder, no error and a selected row.</summary>
        protected virtual bool CanOk()
        {
            return !string.IsNullOrWhiteSpace(OutputFolder) && !HasBlockingError && Items.Any(i => i.IsSelected);
        }

        protected override bool CanExecuteOk() => !IsLoading && CanOk();

        protected override async void OnOkExecute()
        {
            IsLoading = true;
            UpdateCommandStates(OkCommand, BrowseCommand);
            try
            {
                await PerformExtractionAsync();
            }
            catch (Exception ex)
            {
                MessageDialogService?.ShowError("The extraction failed: " + ex.Message, GetSummaryTitle(), MessageDialogButton.OK);
            }
            finally
            {
                IsLoading = false;
                UpdateCommandStates(OkCommand, BrowseCommand);
            }
        }

        protected ProgressOptions CreateProgressOptions()
        {
            return new ProgressOptions
            {
                Title = GetProgressTitle(),
                Message = "Please wait...",
                IsIndeterminate = false,
                BlockOwnerInput = true
            };
        }

        /// <summary>Shows how many rows were extracted and which failed.</summary>
        protected void ShowExtractionSummary(IList<TItem> processedItems, bool anyExtracted)
        {
            int completed = processedItems.Count(i => i.Status == "Completed");
            List<TItem> failed = processedItems.Where(i => i.Status != null && i.Status.StartsWith("Failed", StringComparison.Ordinal)).ToList();
            string message = $"{GetSummaryMessagePrefix()}\n\n{completed} of {processedItems.Count} extracted to:\n{OutputFolder}";
            if (failed.Count > 0)
            {
                message += $"\n\n{failed.Count} failed; see the Status column.";
            }

            if (anyExtracted)
            {
                MessageDialogService?.ShowInformation(message, GetSummaryTitle(), MessageDialogButton.OK);
            }
            else
            {
                MessageDialogService?.ShowWarning(message, GetSummaryTitle(), MessageDialogButton.OK);
            }
        }

        private void BrowseOutputFolder()
        {
            using (var dialog = new System.Windows.Forms.FolderBrowserDialog { Description = GetBrowseDialogTitle(), SelectedPath = OutputFolder ?? string.Empty })
            {
                if (dialog.ShowDialog() == System.Windows.Forms.DialogResult.OK)
                {
                    OutputFolder = dialog.SelectedPath;
                }
            }
        }

        private void ValidateOutputFolder()
        {
            string error = null;
            if (string.IsNullOrWhiteSpace(OutputFolder))
            {
                error = "Select an output folder.";
            }
            else if (RequireUncPath && !OutputFolder.StartsWith(@"\\", StringComparison.Ordinal))
            {
                error = "The service runs on another machine: the output folder must be a UNC path (\\\\server\\share).";
            }

            ValidateAndUpdateError(OutputCategory, "Output", nameof(OutputFolder), "Output folder", error, ValidationSeverity.Error);
            OutputFolderTooltip = error ?? GetSuccessTooltip(Path.GetFullPath(OutputFolder));
            RaisePropertyChanged(nameof(HasBlockingError));
            UpdateCommandStates(OkCommand);
        }
    }
}
