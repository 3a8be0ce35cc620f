/*
 * Code-behind for a window whose header drags it with the left mouse button. It redirects
 * data-grid wheel events so that scrolling over the grid moves an enclosing container.
 */
using System.Windows;
using System.Windows.Input;
using CalteVan.UIResources;
using CalteVan.ViewModel.Wsus;

namespace CalteVan.View.Wsus
{
    /// <summary>
    /// Interaction logic for UnreferencedFoldersView.xaml
    /// </summary>
    public partial class UnreferencedFoldersView : BaseWindow
    {
        public UnreferencedFoldersView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
                this.DragMove();
        }

        private void DataGrid_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            // Handling the preview stops the grid's own scrolling. A bubbling MouseWheel is then
            // raised from the grid so its parents scroll instead.
            e.Handled = true;
            var eventArg = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            };
            ((UIElement)sender).RaiseEvent(eventArg);
        }
    }
}
