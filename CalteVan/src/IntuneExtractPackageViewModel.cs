/*
 * Turns a list of application wrappers into extraction rows and downloads the selected packages
 * through the Intune client into per-app subfolders of a chosen output folder. A row counts as
 * extractable when its id parses as a Guid and the encryption info collection holds an entry for
 * that Guid. LoadAsync first asks the heartbeat client whether this machine is the server, which
 * decides whether the output folder must be a UNC path, and only then runs the base loading.
 * Extraction runs on a background task inside a progress scope, writes a status string onto each
 * row, and ends with a summary dialog.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.UI.Services;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel;
using CalteVan.Wrapper.Generic;
using CalteVan.Wrapper.Intune;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;

public class IntuneExtractPackageViewModel
    : CalteVan.ViewModel.ExtractPackageViewModelBase<
        CalteVan.Wrapper.Generic.ExtractIntuneAppWrapper,
        CalteVan.Wrapper.Intune.Win32LoBAppWrapper>
{
    /// <summary>
    /// Lookup of the key and initialization vector for each app by Guid; when this is null, no row
    /// gets encryption info.
    /// </summary>
    private readonly PackageEncryptionInfoCollection _encryptionInfos;
    private readonly IIntuneClient _intuneClient;
    /// <summary>
    /// Passed unchanged to every ExtractAppContent call.
    /// </summary>
    private readonly Guid _tenantId;

    public override string FeatureUsageKey => "IntuneExtractPackage";

    /// <summary>
    /// Starts as true, so the UNC rule applies until InitializeUncPathRequirement has run during
    /// LoadAsync.
    /// </summary>
    private bool _requireUncPath = true;

    public IntuneExtractPackageViewModel(
        Guid tenantId,
        IIntuneClient intuneClient,
        PackageEncryptionInfoCollection encryptionInfos,
        List<Win32LoBAppWrapper> applications,
        IProgressService progressService,
        IValidationService validationService,
        IHeartbeatClient heartbeatClient)
        : base(
            applications,
            validationService,
            progressService,
            heartbeatClient,
            "Intune App & Update Extraction",
            "Package Extraction",
            @"https://docs.example/ui-doc-intune-application-manager-extract")
    {
        _tenantId = tenantId;
        _intuneClient = intuneClient;
        _encryptionInfos = encryptionInfos;

        InitializeCommands();

        ColumnConfig.Columns.Add(new Column { Header = "Application Name", DataField = "AppName", StartingWidth = 300 });
        ColumnConfig.Columns.Add(new Column { Header = "Status", DataField = "Status", StartingWidth = 200 });
        ColumnConfig.Columns.Add(new Column { Header = "Encryption Info", DataField = "HasEncryptionInfo", StartingWidth = 120 });

        // Rows are shown sorted by application name, A to Z.
        View.SortDescriptions.Add(new SortDescription("AppName", ListSortDirection.Ascending));

        Notes.Add("Select the applications to extract package content for.");
        Notes.Add("Only applications with encryption info available can be extracted.");
        Notes.Add("All packages will be extracted to subfolders in the selected output folder.");
        Notes.Add("The output folder will be created automatically if it does not exist.");
    }

    protected override bool RequireUncPath => _requireUncPath;

    public override async Task LoadAsync()
    {
        // The UNC requirement is settled before the base load, so anything read during that load
        // sees the final value instead of the initial true.
        await InitializeUncPathRequirement();
        await base.LoadAsync();
    }

    protected override string GetBrowseDialogTitle()
    {
        // The dialog title states the UNC rule only when it is currently in force.
        return _requireUncPath
            ? "Select output folder for extracted packages (must be a UNC path)"
            : "Select output folder for extracted packages";
    }

    protected override string GetDefaultOutputFolder()
    {
        // Intune extraction doesn't use a default folder
        return string.Empty;
    }

    protected override string GetProgressTitle()
    {
        return "Extracting Packages";
    }

    protected override string GetSuccessTooltip(string fullPath)
    {
        return $"Packages will be extracted to:\n{fullPath}";
    }

    protected override string GetSummaryMessagePrefix()
    {
        return "Package extraction completed!";
    }

    protected override string GetSummaryTitle()
    {
        return "Extract Complete";
    }

    protected override bool ItemFilterCheck(ExtractIntuneAppWrapper item)
    {
        // A blank or whitespace filter shows every row.
        if (string.IsNullOrWhiteSpace(Filter))
            return true;

        // Case-insensitive substring match on the name: the filter "chrome" keeps a row named
        // "Google Chrome". While a filter is set, rows with no name are hidden.
        return
            (!string.IsNullOrWhiteSpace(item.AppName) && item.AppName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0);
    }

    protected override void LoadApplications(List<Win32LoBAppWrapper> applications)
    {
        foreach (var app in applications)
        {
            var hasEncryptionInfo = false;
            var encryptionKey = string.Empty;
            var initializationVector = string.Empty;

            // An id that is not a Guid never gets encryption info, so its row shows "Not
            // Available" and starts unselected.
            if (Guid.TryParse(app.Id, out var appId))
            {
                var encryptionInfo = _encryptionInfos?.GetItem(appId);

                if (encryptionInfo != null)
                {
                    hasEncryptionInfo = true;
                    encryptionKey = encryptionInfo.EncryptionKey;
                    initializationVector = encryptionInfo.InitializationVector;
                }
            }

            // IsSelected follows hasEncryptionInfo, so only extractable apps are preselected.
            // HasEncryptionInfo holds the display text for the column, not a bool.
            var extractApp = new ExtractIntuneAppWrapper(new ExtractIntuneApp())
            {
                AppId = app.Id,
                AppName = app.DisplayName,
                HasEncryptionInfo = hasEncryptionInfo ? "Available" : "Not Available",
                EncryptionKey = encryptionKey,
                InitializationVector = initializationVector,
                Status = "Ready",
                IsSelected = hasEncryptionInfo
            };

            Items.Add(extractApp);
        }

        // One change notification is raised after all rows are added, not once per row.
        RaisePropertyChanged(nameof(Items));
    }

    protected override async Task PerformExtractionAsync()
    {
        // Selected rows are copied to a list first, so later selection changes do not affect the
        // loop or totalCount.
        var selectedItems = SelectedItems.ToList();
        var totalCount = selectedItems.Count;
        var anyExtracted = false;
        // The output folder is read once here, before the background work starts.
        var outputFolder = OutputFolder;

        using (_progressService.BeginScope(CreateProgressOptions(), this.GetOwnerWindow()))
        {
            // The loop runs off the calling thread, and each app is awaited before the next
            // starts, so extractions never overlap.
            await Task.Run(async () =>
            {
                var currentIndex = 0;

                foreach (var item in selectedItems)
                {
                    currentIndex++;
                    // Progress is the share of items started so far: the 2nd of 4 items sets 50.
                    _progressService.SetProgress((double)currentIndex / totalCount * 100, 100);
                    _progressService.SetMessage($"Extracting package for {item.AppName} ({currentIndex} of {totalCount})...");

                    try
                    {
                        // Create folder name based on app name
                        var safeFolderName = FileSystem.SanitizeFolderName(item.AppName);
                        // Apps whose names sanitize to the same text get the same target folder.
                        var extractFolder = Path.Combine(outputFolder, safeFolderName);

                        _progressService.SetMessage($"Creating extraction request for {item.AppName}...");
                        var extractRequest = new AppContentExtractionRequest(
                            item.AppId,
                            item.EncryptionKey,
                            item.InitializationVector,
                            extractFolder,
                            true
                        );

                        _progressService.SetMessage($"Downloading and extracting encrypted package for {item.AppName}...");
                        await _intuneClient.ExtractAppContent(_tenantId, extractRequest);

                        _progressService.SetMessage($"Package extracted for {item.AppName}");
                        anyExtracted = true;
                        item.Status = "Completed";
                    }
                    catch (Exception ex)
                    {
                        // A failure is recorded on that row and the loop moves on to the next app.
                        // anyExtracted stays false only when no app succeeds.
                        item.Status = $"Failed: {ex.Message}";
                    }
                }
            });
        }

        // Runs after the progress scope is disposed, just before the summary dialog is shown.
        IsLoading = false;

        // Show extraction complete dialog with unified logic
        ShowExtractionSummary(selectedItems, anyExtracted);
    }

    private async Task InitializeUncPathRequirement()
    {
        try
        {
            // A UNC path is waived only when the heartbeat names this machine as its server. A
            // null result, a different server name or any exception keeps it required.
            var ownHeartbeat = await _heartbeatClient.CheckHeartbeatAsync(3);
            if (ownHeartbeat is not null && string.Equals(ownHeartbeat.ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
            {
                _requireUncPath = false;
                return;
            }

            _requireUncPath = true;
        }
        catch (Exception)
        {
            _requireUncPath = true;
        }
    }
}
