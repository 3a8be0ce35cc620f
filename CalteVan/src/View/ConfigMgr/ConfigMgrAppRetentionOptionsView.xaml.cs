/*
 * Window built on BaseWindow that loads its markup and starts a window move through the base
 * SafeDragMove helper when the header is pressed.
 */
using CalteVan.UIResources;
using System.Windows.Input;

namespace CalteVan.View.ConfigMgr
{
    /// <summary>
    /// View for the ConfigMgr application retention options.
    /// </summary>
    public partial class ConfigMgrAppRetentionOptionsView : BaseWindow
    {
        public ConfigMgrAppRetentionOptionsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
