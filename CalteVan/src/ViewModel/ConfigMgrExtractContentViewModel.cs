/*
 * Lists applications with their content sources and copies the source files of the ones the user
 * selects into a chosen output folder. It builds on the shared extract base class, which handles
 * loading, selection, browsing and the summary. At load, a heartbeat check first decides whether
 * the output folder must be a UNC path, and only then does the base load run. LoadApplications
 * probes each application's content sources, so only items with an existing source directory are
 * marked "Yes" and preselected. PerformExtractionAsync copies each selected "Yes" item's content
 * into OutputFolder\<sanitized app name>\<ContentID>, sets each item's Status, and shows the
 * summary after the progress scope is disposed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Services.Interfaces;
using CylaTra;
using TordeNia;
using TordeNia.ConfigMgr;
using CalteVan.Services;
using CalteVan.UIResources;
using CalteVan.Wrapper.ConfigMgr;
using CalteVan.Wrapper.Generic;

namespace CalteVan.ViewModel;

public class ConfigMgrExtractContentViewModel :
    ExtractPackageViewModelBase<ExtractConfigMgrAppWrapper, SmsApplicationWrapper>
{
    /// <summary>
    /// Used twice: while loading, to probe whether content exists, and during extraction, to fetch
    /// the content list again.
    /// </summary>
    private readonly IConfigMgrService _configMgrService;

    public override string FeatureUsageKey => "ConfigMgrExtractContent";


    /// <summary>
    /// Starts as true, so a UNC path is required unless InitializeUncPathRequirement sees the
    /// heartbeat server name match this machine.
    /// </summary>
    private bool _requireUncPath = true;

    public ConfigMgrExtractContentViewModel(
        IConfigMgrService configMgrService,
        List<SmsApplicationWrapper> applications,
        AlroRex.UI.Services.IValidationService validationService,
        IProgressService progressService,
        IHeartbeatClient heartbeatClient)
        : base(applications,
            validationService,
            progressService,
            heartbeatClient,
            "ConfigMgr App Extraction",
            "Content Extraction",
            "https://docs.example/ui-doc-configmgr-application-manager-extract")
    {
        _configMgrService = configMgrService;

        InitializeCommands();

        // DataField names bind to wrapper properties; HasSourceContent holds the text "Yes" or
        // "No", which CanOk and the extraction loop compare against.
        ColumnConfig.Columns.Add(new Column
        {
            Header = "Application Name", DataField = "AppName", StartingWidth = 300
        });
        ColumnConfig.Columns.Add(new Column
        {
            Header = "Publisher", DataField = "Publisher", StartingWidth = 150
        });
        ColumnConfig.Columns.Add(new Column { Header = "Version", DataField = "Version", StartingWidth = 100 });
        ColumnConfig.Columns.Add(new Column
        {
            Header = "Source Available", DataField = "HasSourceContent", StartingWidth = 130
        });
        ColumnConfig.Columns.Add(new Column { Header = "Status", DataField = "Status", StartingWidth = 200 });

        View.SortDescriptions.Add(new SortDescription("AppName", ListSortDirection.Ascending));

        Notes.Add("Select the applications to extract content for.");
        Notes.Add("Only applications with available source content can be extracted.");
        Notes.Add("All application content will be extracted to subfolders in the selected output folder.");
        Notes.Add("The output folder will be created automatically if it does not exist.");
    }

    protected override bool RequireUncPath => _requireUncPath;

    /// <summary>
    /// The UNC requirement is settled before base.LoadAsync, so RequireUncPath already reflects the
    /// heartbeat result when the base load runs.
    /// </summary>
    public override async Task LoadAsync()
    {
        await InitializeUncPathRequirement();
        await base.LoadAsync();
    }

    /// <summary>
    /// An item only counts when it is both selected and has "Yes" in HasSourceContent. For example,
    /// a selection made up only of "No" items keeps OK disabled even with a valid folder.
    /// </summary>
    protected override bool CanOk()
    {
        return !string.IsNullOrWhiteSpace(OutputFolder) &&
               !HasBlockingError &&
               Items.Any(i => i.IsSelected && i.HasSourceContent == "Yes");
    }

    protected override string GetBrowseDialogTitle()
    {
        return RequireUncPath
            ? "Select output folder for extracted content (must be a UNC path)"
            : "Select output folder for extracted content";
    }

    /// <summary>
    /// An empty default means the user must pick a folder; CanOk stays false until OutputFolder is
    /// non-blank.
    /// </summary>
    protected override string GetDefaultOutputFolder()
    {
        return string.Empty;
    }

    protected override string GetProgressTitle()
    {
        return "Extracting Content";
    }

    protected override string GetSuccessTooltip(string fullPath)
    {
        return $"Extracted content will be saved to:\n{fullPath}";
    }

    protected override string GetSummaryMessagePrefix()
    {
        return "Bulk content extraction completed!";
    }

    protected override string GetSummaryTitle()
    {
        return "Bulk Extract Complete";
    }

    /// <summary>
    /// A blank filter shows every item; otherwise the match is a case-insensitive substring of
    /// AppName or Publisher, so "soft" matches a publisher "Microsoft".
    /// </summary>
    protected override bool ItemFilterCheck(ExtractConfigMgrAppWrapper item)
    {
        if (string.IsNullOrWhiteSpace(Filter))
            return true;

        return (!string.IsNullOrWhiteSpace(item.AppName) &&
                item.AppName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0) ||
               (!string.IsNullOrWhiteSpace(item.Publisher) &&
                item.Publisher.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0);
    }

    /// <summary>
    /// Calls the async content query synchronously for each application, one after another. Any
    /// exception, or a list with no existing source directory, marks the item "No" and "Source not
    /// available" and leaves it unselected.
    /// </summary>
    protected override void LoadApplications(List<SmsApplicationWrapper> applications)
    {
        foreach (var app in applications)
        {
            bool hasContent = false;

            try
            {
                var contents = _configMgrService.GetApplicationContentsFromModelNameAsync(app.ModelName).GetAwaiter().GetResult();
                // The property pattern leaves hasContent false for both a null result and an empty
                // list.
                if (contents is { Count: > 0 })
                {
                    // A single content entry whose ContentSource directory exists on disk is
                    // enough to mark the whole application as having content.
                    hasContent = contents.Any(c =>
                        !string.IsNullOrEmpty(c.ContentSource) &&
                        System.IO.Directory.Exists(c.ContentSource));
                }
            }
            catch (Exception)
            {
                hasContent = false;
            }

            var item = new ExtractConfigMgrAppWrapper(new ExtractConfigMgrApp())
            {
                ModelName = app.ModelName,
                AppName = app.Title,
                Publisher = app.Publisher,
                Version = app.Version,
                HasSourceContent = hasContent ? "Yes" : "No",
                Status = hasContent ? "Ready" : "Source not available",
                IsSelected = hasContent
            };
            Items.Add(item);
        }

        // Raised once after all items are added, rather than once per item.
        RaisePropertyChanged(nameof(Items));
    }

    protected override async Task PerformExtractionAsync()
    {
        // Snapshot of the selection, so changes made while the background loop runs do not alter
        // what is processed or the total count.
        var selectedItems = SelectedItems.ToList();
        var totalCount = selectedItems.Count;
        var anyExtracted = false;

        // Cache the output folder value up front
        var outputFolder = OutputFolder;

        // Create progress scope - MUST dispose BEFORE any dialogs are shown
        using (_progressService.BeginScope(new ProgressOptions
               {
                   Title = "Extracting Applications",
                   Message = "Please wait while applications are being extracted from ConfigMgr...",
                   BlockOwnerInput = true
               }, this.GetOwnerWindow()))
        {
            // The copy loop runs on the thread pool inside the progress scope; the scope ends
            // before ShowExtractionSummary so the summary dialog is not blocked by the progress
            // UI.
            await Task.Run(async () =>
            {
                var currentIndex = 0;
                foreach (var item in selectedItems)
                {
                    currentIndex++;
                    // Progress is the 1-based index over the total; with 3 items, the second
                    // reports 2/3*100 ≈ 66.7.
                    _progressService.SetProgress((double)currentIndex / totalCount * 100, 100);
                    _progressService.SetMessage(
                        $"Extracting package for {item.AppName} ({currentIndex} of {totalCount})...");

                    // Items without source content are only reported in the progress message;
                    // their Status is left unchanged and they do not set anyExtracted.
                    if (item.HasSourceContent != "Yes")
                    {
                        _progressService.SetMessage($"Skipped {item.AppName}: Source not available " + item.AppName);
                    }
                    else
                    {
                        try
                        {
                            // The output folder is created only when an item with source content
                            // is reached, inside the try, so a creation failure marks that item as
                            // Failed.
                            if (!Directory.Exists(outputFolder))
                            {
                                Directory.CreateDirectory(outputFolder);
                            }

                            _progressService.SetMessage(
                                $"Getting application contents for {item.AppName}. ({currentIndex} of {totalCount})...");
                            // The content list is fetched again here instead of reusing the
                            // load-time probe, so sources that vanished since loading fall into
                            // the warning branch.
                            var contents = await _configMgrService.GetApplicationContentsFromModelNameAsync(
                                item.ModelName);

                            foreach (var content in contents)
                            {
                                if (string.IsNullOrEmpty(content.ContentSource))
                                    continue;
                                var dirInfo = new DirectoryInfo(content.ContentSource);
                                if (dirInfo.Exists)
                                {
                                    var subdir = outputFolder;
                                    var sanitizedAppName = FileSystem.SanitizeFolderName(item.AppName);
                                    // Each content entry gets its own folder. For example, output
                                    // "\\srv\share", app "Foo App" and ContentID 7 give
                                    // \\srv\share\<sanitized "Foo App">\7.
                                    var path = Path.Combine(subdir, sanitizedAppName, content.ContentID.ToString());
                                    // An existing folder is deleted recursively first, so a rerun
                                    // replaces earlier output; FileInfo.CopyTo without overwrite
                                    // would otherwise throw on a file that already exists.
                                    if (Directory.Exists(path))
                                    {
                                        Directory.Delete(path, true);
                                    }

                                    Directory.CreateDirectory(path);

                                    // Only the top-level files of the source directory are copied;
                                    // its subdirectories are not traversed.
                                    foreach (var file in dirInfo.GetFiles())
                                    {
                                        file.CopyTo(Path.Combine(path, file.Name));
                                    }
                                }
                                else
                                {
                                    _progressService.SetMessage($"Warning: {content.ContentSource} does not exist.");
                                }
                            }

                            _progressService.SetMessage(
                                $"Extraction for {item.AppName} completed. ({currentIndex} of {totalCount})...");
                            item.Status = "Completed";
                            // Set once an item finishes without an exception, even when every one
                            // of its content sources was missing and only warnings were shown.
                            anyExtracted = true;
                            item.Status = "Completed";
                        }
                        catch (Exception ex)
                        {
                            // An exception ends work on this item only; the foreach goes on with
                            // the next selected item.
                            item.Status = "Failed: " + ex.Message;
                            _progressService.SetMessage(
                                $"Extraction for {item.AppName} Failed: {ex.Message}. ({currentIndex} of {totalCount})...");
                            item.Status = "Failed: " + ex.Message;
                        }
                    }
                }
            });
        }

        // Progress scope is now disposed - safe to show dialogs
        IsLoading = false;
        ShowExtractionSummary(selectedItems, anyExtracted);
    }

    /// <summary>
    /// A non-null heartbeat whose ServerName equals Environment.MachineName (case-insensitive)
    /// allows local output paths. A null result, a different name or any exception keeps the UNC
    /// requirement.
    /// </summary>
    private async Task InitializeUncPathRequirement()
    {
        try
        {
            var heartbeat = await _heartbeatClient.CheckHeartbeatAsync(3);
            if (heartbeat != null &&
                string.Equals(heartbeat.ServerName, Environment.MachineName, StringComparison.OrdinalIgnoreCase))
            {
                _requireUncPath = false;
            }
            else
            {
                _requireUncPath = true;
            }
        }
        catch (Exception)
        {
            _requireUncPath = true;
        }
    }
}
