namespace CalteVan.Services
{
    /// <summary>
    /// Result of a context menu action execution
    /// </summary>
    public class ContextMenuActionResult
    {
        #region Public Properties

        /// <summary>
        /// Gets or sets a value indicating whether [success].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [success]; otherwise, <c>false</c>.
        /// </value>
        public bool Success { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether [has changes].
        /// </summary>
        /// <value>
        ///   <c>true</c> if [has changes]; otherwise, <c>false</c>.
        /// </value>
        public bool HasChanges { get; set; }

        /// <summary>
        /// Gets or sets the error message.
        /// </summary>
        /// <value>
        /// The error message.
        /// </value>
        public string? ErrorMessage { get; set; }

        /// <summary>
        /// Gets or sets the data.
        /// </summary>
        /// <value>
        /// The data.
        /// </value>
        public object? Data { get; set; }

        #endregion Public Properties

        #region Public Methods

        /// <summary>
        /// Successes the with changes.
        /// </summary>
        public static ContextMenuActionResult SuccessWithChanges() => new() { Success = true, HasChanges = true };

        /// <summary>
        /// Successes the without changes.
        /// </summary>
        public static ContextMenuActionResult SuccessNoChanges() => new() { Success = true, HasChanges = false };

        /// <summary>
        /// Cancelleds this instance.
        /// </summary>
        public static ContextMenuActionResult Cancelled() => new() { Success = false, HasChanges = false };

        /// <summary>
        /// Faileds the specified error message.
        /// </summary>
        /// <param name="errorMessage">The error message.</param>
        public static ContextMenuActionResult Failed(string errorMessage) => new() { Success = false, HasChanges = false, ErrorMessage = errorMessage };

        #endregion Public Methods
    }
}
