/*
 * Pushes the tree view's selection into the folder browser view model, because a TreeView's
 * SelectedItem is read-only and cannot be bound.
 */
using CalteVan.ViewModel.ConfigMgr;
using System.Windows.Controls;

namespace CalteVan.View.ConfigMgr
{
    public partial class ConsoleFolderBrowserContent : UserControl
    {
        public ConsoleFolderBrowserContent()
        {
            InitializeComponent();
        }

        private void TreeView_SelectedItemChanged(object sender, System.Windows.RoutedPropertyChangedEventArgs<object> e)
        {
            // Selections that are not nodes, or another DataContext type, leave SelectedNode
            // unchanged.
            if (DataContext is ConsoleFolderBrowserViewModel vm && e.NewValue is ConsoleFolderNode node)
                vm.SelectedNode = node;
        }
    }
}
