namespace CalteVan.ViewModel.Settings.Tabs
{
	/// <summary>
	/// Shared base behavior for product tree tabs.
	/// </summary>
	public abstract partial class ProductTreeTabViewModelBase : ViewModelBase
	{
	}
}
