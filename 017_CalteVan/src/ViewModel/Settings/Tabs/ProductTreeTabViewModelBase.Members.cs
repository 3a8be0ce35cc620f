using System.Threading.Tasks;
using TordeNia.Intune;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// The members every product tree tab overrides or uses through the base class: loading the
    /// tab's data, opening the tab's options and the selected tenant (Intune tabs add the side
    /// effects of a tenant change).
    /// </summary>
    public abstract partial class ProductTreeTabViewModelBase
    {
        /// <summary>Loads the tab's trees.</summary>
        public abstract Task LoadDataAsync();

        /// <summary>Opens the options page of the tab's target (NavigateToOptionsCommand).</summary>
        protected abstract void OnNavigateToOptions();

        /// <summary>The tenant whose products the tab shows; null for the targets without tenants.</summary>
        public virtual Tenant SelectedTenant
        {
            get => _selectedTenant;
            set => SetProperty(ref _selectedTenant, value);
        }
    }
}
