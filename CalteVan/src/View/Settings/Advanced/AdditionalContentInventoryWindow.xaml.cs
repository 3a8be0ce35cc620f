using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Settings.Advanced
{
    /// <summary>
    /// Lists the files of the additional content repository and what refers to them.
    /// </summary>
    public partial class AdditionalContentInventoryWindow : BaseWindow
    {
        public AdditionalContentInventoryWindow()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
