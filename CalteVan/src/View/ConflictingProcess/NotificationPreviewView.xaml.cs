/*
 * Code-behind for a BaseWindow that shows a notification preview. The view-model constructor runs
 * the XAML setup first and then sets DataContext. Left-button presses on the header go to
 * SafeDragMove from the base class.
 */
using System.Windows;
using System.Windows.Input;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConflictingProcess;

namespace CalteVan.View.ConflictingProcess
{
    /// <summary>
    /// Interaction logic for NotificationPreviewView.xaml
    /// </summary>
    public partial class NotificationPreviewView : BaseWindow
    {
        public NotificationPreviewView()
        {
            InitializeComponent();
        }

        public NotificationPreviewView(NotificationPreviewViewModel viewModel) : this()
        {
            DataContext = viewModel;
        }

        /// <summary>
        /// Gets the ViewModel from DataContext.
        /// </summary>
        public NotificationPreviewViewModel ViewModel => DataContext as NotificationPreviewViewModel;

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
