/*
 * Code-behind for an about pane that opens web links in the system's default handler. Any launch
 * failure is reported to the user through an error message box instead of escaping as an
 * exception. Hyperlinks arrive through RequestNavigate, and other clickable elements carry their
 * target address in Tag and arrive through a click handler; both start the link the same way.
 */
using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Navigation;
using CalteVan.Controls;
using CalteVan.Services;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for AboutTabView.xaml
    /// </summary>
    public partial class AboutTabView : UserControl
    {
        public AboutTabView()
        {
            InitializeComponent();
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                // UseShellExecute must be true on .NET Core and later, or Process.Start tries to
                // run the URL as an executable file.
                Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
                // Handled is set only after a successful start, so after a failure the navigation
                // event stays unhandled.
                e.Handled = true;
            }
            catch (Exception ex)
            {
                AccessibleMessageBoxService.ShowError($"Failed to open link: {ex.Message}", "Error");
            }
        }

        private void OpenLink_Click(object sender, RoutedEventArgs e)
        {
            // The click does nothing if the sender is not a FrameworkElement or its Tag is not a
            // non-blank string.
            if (sender is FrameworkElement element && element.Tag is string url && !string.IsNullOrWhiteSpace(url))
            {
                try
                {
                    Process.Start(new ProcessStartInfo(url) { UseShellExecute = true });
                }
                catch (Exception ex)
                {
                    AccessibleMessageBoxService.ShowError($"Failed to open link: {ex.Message}", "Error");
                }
            }
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            // Replaces the default automation peer with PaneAutomationPeer for accessibility
            // clients.
            return new PaneAutomationPeer(this);
        }
    }
}
