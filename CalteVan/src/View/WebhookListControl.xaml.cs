using System.Windows.Controls;

namespace CalteVan.View
{
    /// <summary>
    /// The alerts page list of notification webhooks.
    /// </summary>
    public partial class WebhookListControl : UserControl
    {
        public WebhookListControl()
        {
            InitializeComponent();
        }
    }
}
