/*
 * Code-behind for a BaseWindow dialog whose sole added behavior is moving the window when its
 * header is pressed.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    public partial class ManageMstFileView : BaseWindow
    {
        public ManageMstFileView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
