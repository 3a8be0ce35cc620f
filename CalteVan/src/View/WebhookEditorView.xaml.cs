using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Edits one notification webhook.
    /// </summary>
    public partial class WebhookEditorView : BaseWindow
    {
        public WebhookEditorView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
