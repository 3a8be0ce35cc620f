namespace CalteVan.Services
{
    /// <summary>
    /// Raised after a filter preset is saved or deleted, so the Filters menu can be refreshed.
    /// </summary>
    public class FilterPresetsChangedEvent
    {
    }
}
