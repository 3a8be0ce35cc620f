using System.ComponentModel;
using CalteVan.ViewModel.Settings.Tabs;

namespace CalteVan.ViewModel.Settings.Tabs
{
    /// <summary>
    /// Sort modes for the Package Analysis / Feature Update grids.
    /// </summary>
    public enum GridSortMode
    {
        /// <summary>Sort by product name A → Z.</summary>
        [Description("Name A → Z")]
        NameAscending,

        /// <summary>Sort by product name Z → A.</summary>
        [Description("Name Z → A")]
        NameDescending,

        /// <summary>Sort by vendor A → Z.</summary>
        [Description("Vendor A → Z")]
        VendorAscending,

        /// <summary>Sort by vendor Z → A.</summary>
        [Description("Vendor Z → A")]
        VendorDescending
    }
}
