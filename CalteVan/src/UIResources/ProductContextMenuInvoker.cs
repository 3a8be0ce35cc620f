using System;
using System.Collections;
using System.Linq;
using CalteVan.ViewModel.ProductTree;
using CalteVan.Wrapper;
using static PelbeFen.Enums;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Runs one action of a product tree item's context menu without opening the menu: the menu
    /// is built for the item, and the command of the item that carries the action is executed.
    /// </summary>
    public static class ProductContextMenuInvoker
    {
        /// <summary>A product is built with its own check state.</summary>
        public static bool TryInvoke(ProductTreeContextMenuAction action, object item, PackageSource packageSource,
            Action<object, bool, PackageSource> buildContextMenu, IEnumerable contextMenuItems)
            => TryInvoke(action, item, (item as ProductWrapper)?.Selected ?? false, packageSource, buildContextMenu, contextMenuItems);

        /// <summary>True when the menu offered the action, enabled, and its command ran.</summary>
        public static bool TryInvoke(ProductTreeContextMenuAction action, object item, bool isSelected, PackageSource packageSource,
            Action<object, bool, PackageSource> buildContextMenu, IEnumerable contextMenuItems)
        {
            if (item == null || buildContextMenu == null || contextMenuItems == null)
            {
                return false;
            }

            buildContextMenu(item, isSelected, packageSource);
            ProductTreeContextMenuItemViewModel menuItem = contextMenuItems.OfType<ProductTreeContextMenuItemViewModel>()
                .FirstOrDefault(candidate => !candidate.IsSeparator && candidate.Action == action && candidate.IsVisible && candidate.IsEnabled);
            if (menuItem?.Command == null || !menuItem.Command.CanExecute(menuItem.CommandParameter))
            {
                return false;
            }

            menuItem.Command.Execute(menuItem.CommandParameter);
            return true;
        }
    }
}
