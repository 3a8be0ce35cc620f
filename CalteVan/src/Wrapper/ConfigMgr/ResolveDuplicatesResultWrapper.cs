/*
 * Turns a duplicate-resolution result into bindable lists. Every model entry is wrapped once into
 * Entries, and Entries is then split by resolve reason into six filtered collections. Counts come
 * from the model summary, and processing state lives only in the wrapper. The filtered collections
 * hold the same wrapper instances as Entries, so selecting or processing an entry in one list
 * shows in the others.
 */
using TordeNia.ConfigMgr;
using System.Collections.ObjectModel;
using System.Linq;

namespace CalteVan.Wrapper.ConfigMgr;

public class ResolveDuplicatesResultWrapper : ModelWrapper<ResolveDuplicatesResult>
{
    private bool _isProcessing;
    private string? _statusMessage;

    /// <summary>
    /// Entries must be filled before RefreshFilteredCollections runs, because the refresh filters
    /// Entries; model entries added after construction are not wrapped.
    /// </summary>
    public ResolveDuplicatesResultWrapper(ResolveDuplicatesResult model) : base(model)
    {
        // Initialize base collection
        Entries = new ObservableCollection<DuplicatesEntryWrapper>(
            Model.Entries.Select(e => new DuplicatesEntryWrapper(e)));

        // Initialize filtered collections
        RefreshFilteredCollections();
    }

    // Main collection - all entries
    public ObservableCollection<DuplicatesEntryWrapper> Entries { get; }

    // Filtered collections for different reasons
    public ObservableCollection<DuplicatesEntryWrapper> ValidEntries { get; private set; }
    public ObservableCollection<DuplicatesEntryWrapper> MovableEntries { get; private set; }
    public ObservableCollection<DuplicatesEntryWrapper> DuplicateEntries { get; private set; }
    public ObservableCollection<DuplicatesEntryWrapper> OrphanedContentEntries { get; private set; }
    public ObservableCollection<DuplicatesEntryWrapper> OrphanedAppEntries { get; private set; }
    public ObservableCollection<DuplicatesEntryWrapper> VersionMatchEntries { get; private set; }

    // Simulation mode flag
    public bool IsSimulation => Model.DryRun;

    // Summary properties for easy access
    public int TotalEntries => Model.Entries.Count;
    /// <summary>
    /// These counts are read from the model summary, not from the sizes of the filtered
    /// collections.
    /// </summary>
    public int ValidCount => Model.Summary.GetCount(ResolveReason.Valid);
    public int MovableCount => Model.Summary.GetCount(ResolveReason.Movable);
    public int DuplicateCount => Model.Summary.GetCount(ResolveReason.Duplicate);
    public int OrphanedContentCount => Model.Summary.GetCount(ResolveReason.OrphanedContent);
    public int OrphanedAppCount => Model.Summary.GetCount(ResolveReason.OrphanedApp);
    public int VersionMatchCount => Model.Summary.GetCount(ResolveReason.VersionMatch);
    /// <summary>
    /// Counts entries that need an automatic action. For the entries (Duplicate, DeleteApp),
    /// (Valid, None) and (OrphanedApp, Investigate) the result is 1, since None, Investigate and
    /// Valid are all excluded.
    /// </summary>
    public int ActionRequiredCount => Entries.Count(e =>
        e.SuggestedAction != RemediationAction.None &&
        e.SuggestedAction != RemediationAction.Investigate &&
        e.Reason != ResolveReason.Valid);

    // UI state properties
    public bool HasData => TotalEntries > 0;

    /// <summary>
    /// Raises a notification only when the value actually changes; StatusMessage follows the same
    /// rule using string value equality.
    /// </summary>
    public bool IsProcessing
    {
        get => _isProcessing;
        set
        {
            if (_isProcessing != value)
            {
                _isProcessing = value;
                RaisePropertyChanged(nameof(IsProcessing));
            }
        }
    }

    public string? StatusMessage
    {
        get => _statusMessage;
        set
        {
            if (_statusMessage != value)
            {
                _statusMessage = value;
                RaisePropertyChanged(nameof(StatusMessage));
            }
        }
    }

    /// <summary>Refreshes all filtered collections based on current Entries.</summary>
    public void RefreshFilteredCollections()
    {
        // Each refresh builds new collection instances rather than clearing the old ones, so
        // anything holding a previous instance keeps its old contents until it re-reads the
        // property. An entry whose reason matches none of the six values appears only in Entries.
        ValidEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.Valid));
        MovableEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.Movable));
        DuplicateEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.Duplicate));
        OrphanedContentEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.OrphanedContent));
        OrphanedAppEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.OrphanedApp));
        VersionMatchEntries = new ObservableCollection<DuplicatesEntryWrapper>(Entries.Where(e => e.Reason == ResolveReason.VersionMatch));

        // The properties now point at new objects; without these notifications, bindings would
        // keep showing the old collections.
        RaisePropertyChanged(nameof(ValidEntries));
        RaisePropertyChanged(nameof(MovableEntries));
        RaisePropertyChanged(nameof(DuplicateEntries));
        RaisePropertyChanged(nameof(OrphanedContentEntries));
        RaisePropertyChanged(nameof(OrphanedAppEntries));
        RaisePropertyChanged(nameof(VersionMatchEntries));

        // Count properties are computed on read, so raising them makes bindings re-read the
        // summary and re-run ActionRequiredCount over Entries.
        RaisePropertyChanged(nameof(ValidCount));
        RaisePropertyChanged(nameof(MovableCount));
        RaisePropertyChanged(nameof(DuplicateCount));
        RaisePropertyChanged(nameof(OrphanedContentCount));
        RaisePropertyChanged(nameof(OrphanedAppCount));
        RaisePropertyChanged(nameof(VersionMatchCount));
        RaisePropertyChanged(nameof(ActionRequiredCount));
    }
}
