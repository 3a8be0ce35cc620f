namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    /// <summary>
    /// Defines the cell editor types available for editable columns in the assignment manager grid.
    /// </summary>
    public enum AssignmentCellEditor
    {
        /// <summary>
        /// No custom editor - use default Telerik text editor
        /// </summary>
        None,
        
        /// <summary>
        /// Assignment target editor (Include/Exclude toggle + AssignmentPicker button)
        /// Used for: IncludedGroups, ExcludedGroups columns
        /// </summary>
        Assignment,
        
        /// <summary>
        /// Filter editor (toggle + behavior + selector button + AssignmentFilterPicker button)
        /// Used for: Filters column
        /// </summary>
        Filter
    }
}
