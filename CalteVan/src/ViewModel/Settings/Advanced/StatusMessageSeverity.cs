namespace CalteVan.ViewModel.Settings.Advanced
{
    /// <summary>
    /// Shared severity for inline status messages presented in the scheduler tab.
    /// </summary>
    public enum StatusMessageSeverity
    {
        /// <summary>
        /// Listed from least to most severe.
        /// </summary>
        Information,
        Success,
        Warning,
        Error
    }
}
