using System.Threading.Tasks;
using CalteVan.ViewModel.ProductTree;

namespace CalteVan.Services;

/// <summary>
/// Service for handling product tree context menu actions.
/// </summary>
public interface IProductTreeContextMenuService
{
    /// <summary>
    /// Handles a context menu action asynchronously.
    /// </summary>
    Task<ContextMenuActionResult> HandleActionAsync(
        ProductTreeContextMenuAction action,
        ContextMenuActionContext context);
}
