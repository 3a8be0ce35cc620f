/*
 * Code-behind for a window that can be moved by dragging its header.
 */
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View.Intune
{
    public partial class IntuneReportDashboardView
    {
        public IntuneReportDashboardView()
        {
            this.InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // DragMove needs the left button held down, so other buttons are filtered out here.
            if (e.ChangedButton == MouseButton.Left)
                this.DragMove();
        }
    }
}
