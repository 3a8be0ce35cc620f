/*
 * Code-behind for the certificate selector window. The injected view model becomes the
 * DataContext, and after the first render the grid scrolls to the preselected certificate and
 * focuses its row.
 */
namespace CalteVan.View.Certificates
{
    using CalteVan.UIResources;
    using CalteVan.ViewModel.Certificates;
    using System;
    using System.Windows;
    using System.Windows.Input;

    /// <summary>
    /// Interaction logic for CertificateSelectorView.xaml.
    /// </summary>
    public partial class CertificateSelectorView : BaseWindow
    {
        public CertificateSelectorView(CertificateSelectorViewModel viewModel)
        {
            this.InitializeComponent();
            // The ContentRendered handler reads the view model back from this DataContext, so it
            // must be set before rendering.
            this.DataContext = viewModel;

            // Scroll to selected certificate when window is loaded/shown
            this.ContentRendered += CertificateSelectorView_ContentRendered;
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // WPF's DragMove throws InvalidOperationException when the left button is not down, so
            // the state is checked first.
            if (e.ButtonState == MouseButtonState.Pressed)
            {
                this.DragMove();
            }
        }

        private void CertificateSelectorView_ContentRendered(object sender, EventArgs e)
        {
            // Does nothing when no certificate is preselected.
            if (this.DataContext is CertificateSelectorViewModel viewModel && viewModel.SelectedCertificate != null)
            {
                this.CertificatesDataGrid.ScrollIntoView(viewModel.SelectedCertificate);
                // Forces layout after scrolling so the row container for the selected item exists
                // before it is looked up.
                this.CertificatesDataGrid.UpdateLayout();

                // Ensure the selected row is visible and focused
                var container = this.CertificatesDataGrid.ItemContainerGenerator.ContainerFromItem(viewModel.SelectedCertificate) as System.Windows.Controls.DataGridRow;
                // ContainerFromItem yields null if the row was not generated, so focusing is
                // skipped in that case.
                container?.Focus();
            }
        }
    }
}
