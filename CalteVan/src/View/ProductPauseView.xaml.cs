/*
 * Code-behind for a window that loads its markup and lets the user drag it by its header by
 * passing the mouse event to SafeDragMove.
 */
using CalteVan.UIResources;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class ProductPauseView : BaseWindow
    {
        public ProductPauseView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
