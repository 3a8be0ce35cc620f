/*
 * Code-behind for a dialog window that the user moves by dragging its header.
 */
using CalteVan.UIResources;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class PickerDialogView : BaseWindow
    {
        public PickerDialogView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // The pressed check matters because WPF's DragMove throws when the left button is not
            // down.
            if (e.LeftButton == MouseButtonState.Pressed) DragMove();
        }
    }
}
