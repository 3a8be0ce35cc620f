using AlroRex.Helpers;
using TordeNia.ConfigMgr;
using CalteVan.Wrapper.Interfaces;
using System;

namespace CalteVan.Wrapper.ConfigMgr;

/// <summary>
/// Wraps one duplicate scan entry with selection and processed state; the directory and app parts
/// may each be null.
/// </summary>
public class DuplicatesEntryWrapper : ModelWrapper<DuplicatesEntry>, ISelectable
{
    // Selection and UI state properties
    private bool _isSelected = false;
    private bool _isProcessed = false;
    /// <summary>
    /// -1 means no supersedence position has been assigned.
    /// </summary>
    private int _supersedenceIndex = -1;

    public DuplicatesEntryWrapper(DuplicatesEntry model) : base(model)
    {
    }

    // Core Properties
    public Guid Id => Model.Id;


    /// <summary>
    /// Explicit implementation gives ISelectable a string id while the public Id stays a Guid.
    /// </summary>
    string ISelectable.Id => Model.Id.ToString();

    public ResolveReason Reason => Model.Reason;
    public RemediationAction SuggestedAction => Model.SuggestedAction;
    public string? Notes => Model.Notes;

    // Availability Flags
    public bool HasDirectory => Model.HasDirectory;
    public bool HasApp => Model.HasApp;
    public bool CanMove => Model.CanMove;
    public bool CanDeleteApp => Model.CanDeleteApp;
    public bool CanDeleteContent => Model.CanDeleteContent;

    // Directory Properties (delegated to nested DirectoryEntryInfo)
    public string DirectoryPath => Model.Directory?.DirInfo?.FullName ?? "(none)";
    public string DirectoryVendor => Model.Directory?.Vendor ?? string.Empty;
    public string DirectoryProduct => Model.Directory?.Product ?? string.Empty;
    public Guid DirectoryUpdateId => Model.Directory?.UpdateId ?? Guid.Empty;
    public bool DirectoryMainFileExists => Model.Directory?.MainFileExists ?? false;
    public bool DirectoryIsRetained => Model.Directory?.RetainedApp ?? false;
    public bool DirectoryIsNested => Model.Directory?.NestedRetainedApp ?? false;
    public string DirectoryPackageId => Model.Directory?.AppSettingsinstance?.PackageID ?? string.Empty;
    /// <summary>
    /// True only when the directory exists on disk and its main file is present; any null link
    /// yields false.
    /// </summary>
    public bool DirectoryWellFormed => Model.Directory is not null && Model.Directory.DirInfo is not null && Model.Directory.DirInfo.Exists && Model.Directory.MainFileExists;

    // App Properties (delegated to nested ConfigMgrAppEntryInfo)
    public string AppModelName => Model.App?.ModelName ?? "(none)";
    public string AppPackageId => Model.App?.PackageId ?? string.Empty;
    public string AppSourceFolder => Model.App?.SourceFolder ?? "(none)";
    public string AppVersion => Model.App?.SoftwareVersion ?? string.Empty;
    public DateTime? AppCreatedDate => Model.App?.CreatedDate;
    public DateTime? AppModifiedDate => Model.App?.ModifiedDate;
    public Guid AppUpdateId => Model.App?.UpdateId ?? Guid.Empty;
    public int AppDependentTaskSequences => Model.App?.NumberOfDependentTaskSequences ?? 0;
    public int AppDeploymentCount => Model.App?.NumberOfDeployments ?? 0;
    public int ApplicationGroupCount => Model.App?.NumberOfApplicationGroups ?? 0;
    public int AppDependentDTs => Model.App?.NumberOfDependentDTs ?? 0;
    /// <summary>
    /// Null app or null DP list both count as zero servers.
    /// </summary>
    public int AvailableContentServers => Model.App?.AvailableDPs?.Count ?? 0;

    // UI-only properties (not in Model)
    public int SupersedenceIndex
    {
        get => _supersedenceIndex;
        set
        {
            if (_supersedenceIndex != value)
            {
                _supersedenceIndex = value;
                RaisePropertyChanged(nameof(SupersedenceIndex));
            }
        }
    }

    public bool IsSelected
    {
        get => _isSelected;
        set
        {
            if (_isSelected != value)
            {
                _isSelected = value;
                RaisePropertyChanged(nameof(IsSelected));
            }
        }
    }

    public bool IsProcessed
    {
        get => _isProcessed;
        set
        {
            if (_isProcessed != value)
            {
                _isProcessed = value;
                RaisePropertyChanged(nameof(IsProcessed));
                // IsSelectable depends on IsProcessed, so its binding must be told when
                // IsProcessed changes.
                RaisePropertyChanged(nameof(IsSelectable)); // Update selectability when processed status changes
            }
        }
    }

    // Display Properties
    public bool IsSelectable => Model.Reason != ResolveReason.Valid && !IsProcessed;

    public string ReasonDescription => Reason switch
    {
        ResolveReason.Valid => "✓ Valid",
        ResolveReason.OrphanedContent => "⚠ Orphaned Content",
        ResolveReason.OrphanedApp => "⚠ Orphaned App",
        ResolveReason.Movable => "→ Needs Move",
        ResolveReason.Duplicate => "× Duplicate",
        ResolveReason.VersionMatch => "≈ Version Match",
        _ => "? Unknown"
    };

    public string ActionDescription => SuggestedAction switch
    {
        RemediationAction.None => "No action needed",
        RemediationAction.DeleteContent => "Delete content folder",
        RemediationAction.DeleteApp => "Delete ConfigMgr application",
        RemediationAction.DeleteAppAndContent => "Delete both app and content",
        RemediationAction.MoveContent => "Move content to correct location",
        RemediationAction.Investigate => "Manual investigation required",
        _ => "Unknown action"
    };

    /// <summary>
    /// Gets the update ID to display in the UI, preferring App.UpdateId but falling back to Directory.UpdateId.
    /// This ensures the update ID is always visible for duplicate entries even when there's no associated app.
    /// </summary>
    public Guid DisplayUpdateId
    {
        get
        {
            // Prefer the App's UpdateId if it exists
            if (AppUpdateId != Guid.Empty)
                return AppUpdateId;

            // Fall back to Directory's UpdateId for duplicate entries
            return DirectoryUpdateId;
        }
    }

    /// <summary>
    /// Gets the vendor to display in the UI.
    /// For directory entries: gets directly from Model.Directory.Vendor.
    /// For app-only entries: parses from vendor folder name in SourceFolder.
    /// For orphaned apps with no vendor folder: uses UpdateId as display name.
    /// </summary>
    public string DisplayVendor
    {
        get
        {
            // For directory entries, use direct Vendor property
            if (!string.IsNullOrWhiteSpace(DirectoryVendor))
                return DirectoryVendor;

            // For app entries, parse from vendor folder (velveren-Vendor)
            var vendor = ConfigMgrDuplicateHelper.GetVendorFromSourceFolder(AppSourceFolder);
            if (!string.IsNullOrWhiteSpace(vendor))
                return vendor;

            // Fallback: Use UpdateId for orphaned apps with no vendor folder
            if (Reason == ResolveReason.OrphanedApp && DisplayUpdateId != Guid.Empty)
                return DisplayUpdateId.ToString();

            return string.Empty;
        }
    }

    /// <summary>
    /// Gets the product to display in the UI.
    /// For directory entries: gets directly from Model.Directory.Product.
    /// For app-only entries: parses from SourceFolder (e.g., ".../Apr_7_zip/1/Application" → "7_zip").
    /// </summary>
    public string DisplayProduct
    {
        get
        {
            // For directory entries, use direct Product property
            if (!string.IsNullOrWhiteSpace(DirectoryProduct))
                return DirectoryProduct;

            // For app entries, parse from SourceFolder folder structure
            return ConfigMgrDuplicateHelper.GetProductFromSourceFolder(AppSourceFolder) ?? string.Empty;
        }
    }

    /// <summary>
    /// False when there is no app; an app is unused only when all four reference counts are zero.
    /// </summary>
    public bool IsUnused => HasApp && AppDependentTaskSequences == 0 && AppDeploymentCount == 0 && ApplicationGroupCount == 0 && AppDependentDTs == 0;
}
