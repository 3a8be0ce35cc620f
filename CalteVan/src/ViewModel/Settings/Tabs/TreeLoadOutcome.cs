/*
 * Result of a tree load: loaded, nothing found, or failed.
 */
namespace CalteVan.ViewModel.Settings.Tabs
{
    public enum TreeLoadOutcome
    {
        Loaded,
        Empty,
        Failed
    }
}
