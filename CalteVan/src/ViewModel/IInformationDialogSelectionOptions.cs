using CalteVan.Wrapper;
using CalteVan.Wrapper.Interfaces;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Optional interface for list dialogs that want a per-row checkbox/radio selection UI instead of normal
    /// DataGrid highlight selection. Implementers expose whether a row is eligible for the leading
    /// checkbox/radio (<see cref="IsRowSelectable"/>).
    /// </summary>
    public interface IInformationDialogSelectionOptions
    {
        /// <summary>False for rows that have been formally excluded, so the checkbox control is hidden.</summary>
        bool IsRowSelectable { get; }
    }
}
