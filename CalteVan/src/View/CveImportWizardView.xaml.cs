/*
 * Code-behind for a wizard window that closes itself when its CveImportWizardViewModel raises
 * RequestClose. It subscribes on Loaded, using whatever DataContext is set at that moment, and
 * unsubscribes in OnClosed so the view model keeps no reference to the closed window. It also
 * passes mouse-wheel input from a data grid on to the grid's ancestors, so an enclosing scroll
 * area moves instead of the grid.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using CalteVan.Services;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for CveImportWizardView.xaml
    /// </summary>
    public partial class CveImportWizardView : BaseWindow
    {
        public CveImportWizardView()
        {
            InitializeComponent();

            // Subscribe to ViewModel's RequestClose event
            Loaded += (s, e) =>
            {
                if (DataContext is CveImportWizardViewModel viewModel)
                {
                    viewModel.RequestClose += OnViewModelRequestClose;
                }
            };
        }

        private void OnViewModelRequestClose(object sender, bool saveChanges)
        {
            // Closes whatever the saveChanges value is.
            Close();
        }

        protected override void OnClosed(EventArgs e)
        {
            // Unsubscribe from ViewModel event
            if (DataContext is CveImportWizardViewModel viewModel)
            {
                viewModel.RequestClose -= OnViewModelRequestClose;
            }
            base.OnClosed(e);
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }

        /// <summary>
        /// Handling the preview event stops the grid's inner scroll viewer from taking the wheel.
        /// Raising a new MouseWheel event on the grid starts the bubble at the grid itself, so it
        /// skips the grid's own scrolling and reaches ancestors such as an enclosing scroll viewer.
        /// </summary>
        private void DataGrid_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            e.Handled = true;

            var forwardedEvent = new MouseWheelEventArgs(e.MouseDevice, e.Timestamp, e.Delta)
            {
                RoutedEvent = UIElement.MouseWheelEvent,
                Source = sender
            };

            ((UIElement)sender).RaiseEvent(forwardedEvent);
        }
    }
}
