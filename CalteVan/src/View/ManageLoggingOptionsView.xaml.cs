using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// The logging options of a product, shown through ManageLoggingOptionsContent.
    /// </summary>
    public partial class ManageLoggingOptionsView : BaseWindow
    {
        public ManageLoggingOptionsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
