using System.Windows;
using System.Windows.Controls;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for SmtpSettingsView.xaml
    /// </summary>
    public partial class SmtpSettingsView : UserControl
    {
        /// <summary>
        /// SMTP settings pane; it has no code-behind logic.
        /// </summary>
        public SmtpSettingsView()
        {
            InitializeComponent();
        }
    }
}
