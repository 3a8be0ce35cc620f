namespace CalteVan.UIResources
{
    /// <summary>
    /// Selection mode for the data grid (e.g. hide checkboxes or show checkboxes for dialogs).
    /// </summary>
    public enum DataGridSelectionMode
    {
        /// <summary>No checkboxes (default).</summary>
        None,
        /// <summary>Checkboxes shown for picker/selection dialogs.</summary>
        Picker,
        /// <summary>Management tools (Exclude, Assignment Manager): checkboxes + Check All / Uncheck All toolbar.</summary>
        Management
    }
}
