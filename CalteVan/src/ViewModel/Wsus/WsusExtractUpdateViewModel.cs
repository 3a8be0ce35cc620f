using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.Generic;
using CylaTra;
using TordeNia;
using TordeNia.Wsus;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.Wsus
{
    /// <summary>
    /// Copies the content of the selected published WSUS updates into the chosen output folder, one
    /// subfolder per update.
    /// </summary>
    public class WsusExtractUpdateViewModel
        : ExtractPackageViewModelBase<ExtractWsusUpdateWrapper, UpdatesModificationWizardViewModel.UpdateItemWrapper>
    {
        private readonly IWsusService _wsusService;
        private readonly Dictionary<string, UpdatesModificationWizardViewModel.UpdateItemWrapper> _sources =
            new Dictionary<string, UpdatesModificationWizardViewModel.UpdateItemWrapper>(StringComparer.OrdinalIgnoreCase);
        private bool _requireUncPath = true;

        public override string FeatureUsageKey => "WsusExtractUpdate";

        public WsusExtractUpdateViewModel(
            IWsusService wsusService,
            List<UpdatesModificationWizardViewModel.UpdateItemWrapper> updates,
            IValidationService validationService,
            IProgressService progressService,
            IHeartbeatClient heartbeatClient)
            : base(updates, validationService, progressService, heartbeatClient,
                "WSUS Update Extraction", "Content Extraction", "https://docs.vendor.example/ui-doc-wsus-update-manager-extract")
        {
            _wsusService = wsusService ?? throw new ArgumentNullException(nameof(wsusService));
            InitializeCommands();

            ColumnConfig.Columns.Add(new Column { Header = "Update", DataField = nameof(ExtractWsusUpdateWrapper.Title), StartingWidth = 320 });
            ColumnConfig.Columns.Add(new Column { Header = "Vendor", DataField = nameof(ExtractWsusUpdateWrapper.Vendor), StartingWidth = 150 });
            ColumnConfig.Columns.Add(new Column { Header = "Content Available", DataField = nameof(ExtractWsusUpdateWrapper.HasContent), StartingWidth = 130 });
            ColumnConfig.Columns.Add(new Column { Header = "Status", DataField = nameof(ExtractWsusUpdateWrapper.Status), StartingWidth = 200 });

            View.SortDescriptions.Add(new SortDescription(nameof(ExtractWsusUpdateWrapper.Title), ListSortDirection.Ascending));

            Notes.Add("Select the updates to extract content for.");
            Notes.Add("Only updates whose content is stored on the WSUS server can be extracted.");
            Notes.Add("Each update's content is copied to a subfolder of the selected output folder.");
        }

        protected override bool RequireUncPath => _requireUncPath;

        public override async Task LoadAsync()
        {
            // The output folder may be local only when the service runs on this machine.
            try
            {
                var heartbeat = await _heartbeatClient.CheckHeartbeatAsync(3);
                _requireUncPath = !(heartbeat != null && string.Equals(heartbeat.ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase));
            }
            catch (Exception)
            {
                _requireUncPath = true;
            }

            await base.LoadAsync();
        }

        protected override string GetBrowseDialogTitle() => RequireUncPath
            ? "Select output folder for extracted content (must be a UNC path)"
            : "Select output folder for extracted content";

        protected override string GetDefaultOutputFolder() => string.Empty;

        protected override string GetProgressTitle() => "Extracting Updates";

        protected override string GetSuccessTooltip(string fullPath) => $"Extracted content will be saved to:\n{fullPath}";

        protected override string GetSummaryMessagePrefix() => "Update content extraction completed!";

        protected override string GetSummaryTitle() => "Extract Complete";

        protected override bool ItemFilterCheck(ExtractWsusUpdateWrapper item)
        {
            return string.IsNullOrWhiteSpace(Filter)
                || (item.Title ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0
                || (item.Vendor ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        protected override void LoadApplications(List<UpdatesModificationWizardViewModel.UpdateItemWrapper> applications)
        {
            _sources.Clear();
            foreach (var update in applications)
            {
                _sources[update.Id] = update;
                Items.Add(new ExtractWsusUpdateWrapper(new ExtractWsusUpdate())
                {
                    UpdateId = update.Id,
                    Title = update.Title,
                    Vendor = update.Vendor,
                    Classification = update.Classification,
                    HasContent = update.HasContent ? "Yes" : "No",
                    Status = update.HasContent ? "Ready" : "Content not available",
                    IsSelected = update.HasContent
                });
            }
        }

        protected override async Task PerformExtractionAsync()
        {
            List<ExtractWsusUpdateWrapper> selected = SelectedItems.ToList();
            string outputFolder = OutputFolder;
            bool anyExtracted = false;
            int index = 0;
            using (_progressService.BeginScope(CreateProgressOptions(), this.GetOwnerWindow()))
            {
                foreach (ExtractWsusUpdateWrapper item in selected)
                {
                    index++;
                    _progressService.SetProgress((double)index / selected.Count * 100, 100);
                    _progressService.SetMessage($"Extracting {item.Title} ({index} of {selected.Count})...");
                    try
                    {
                        WsusUpdateDto update = _sources[item.UpdateId].Update;
                        List<string> contentPaths = await _wsusService.GetContentPaths(update.ID, update.RevisionNumber).ConfigureAwait(true);
                        string target = Path.Combine(outputFolder, FileSystem.SanitizeFolderName(item.Title));
                        Directory.CreateDirectory(target);
                        foreach (string path in contentPaths ?? new List<string>())
                        {
                            if (File.Exists(path))
                            {
                                File.Copy(path, Path.Combine(target, Path.GetFileName(path)), true);
                            }
                            else if (Directory.Exists(path))
                            {
                                foreach (FileInfo file in new DirectoryInfo(path).GetFiles())
                                {
                                    file.CopyTo(Path.Combine(target, file.Name), true);
                                }
                            }
                        }

                        item.Status = "Completed";
                        anyExtracted = true;
                    }
                    catch (Exception ex)
                    {
                        item.Status = "Failed: " + ex.Message;
                    }
                }
            }

            IsLoading = false;
            ShowExtractionSummary(selected, anyExtracted);
        }
    }
}
