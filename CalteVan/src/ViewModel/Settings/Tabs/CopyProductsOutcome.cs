namespace CalteVan.ViewModel.Settings.Tabs
{
	/// <summary>
	/// Carries the severity, caption, and message from a copy-products operation,
	/// allowing the operation to run off the UI thread and defer the dialog to the caller.
	/// </summary>
	public class CopyProductsOutcome
	{
		/// <summary>
		/// All three values are fixed here, so the outcome can move from a worker thread to the UI
		/// thread unchanged.
		/// </summary>
		public CopyProductsOutcome(MessageDialogImage severity, string caption, string message)
		{
			Severity = severity;
			Caption = caption;
			Message = message;
		}

		public MessageDialogImage Severity { get; }

		public string Caption { get; }

		public string Message { get; }
	}
}
