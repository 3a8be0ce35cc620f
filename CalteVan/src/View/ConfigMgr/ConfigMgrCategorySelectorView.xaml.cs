/*
 * Window built on BaseWindow that loads its markup and moves the window when its header is pressed
 * with the left button.
 */
using CalteVan.UIResources;
using System.Windows.Input;

namespace CalteVan.View.ConfigMgr
{
    /// <summary>
    /// View for selecting ConfigMgr categories.
    /// </summary>
    public partial class ConfigMgrCategorySelectorView : BaseWindow
    {
        public ConfigMgrCategorySelectorView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // WPF DragMove needs the left button held down, so other buttons are filtered out
            // here.
            if (e.ChangedButton == MouseButton.Left)
                DragMove();
        }
    }
}
