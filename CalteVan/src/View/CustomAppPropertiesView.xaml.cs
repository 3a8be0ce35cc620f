/*
 * Code-behind for a BaseWindow dialog whose only added behavior is letting the user move the
 * window by pressing on its header.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    public partial class CustomAppPropertiesView : BaseWindow
    {
        public CustomAppPropertiesView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
