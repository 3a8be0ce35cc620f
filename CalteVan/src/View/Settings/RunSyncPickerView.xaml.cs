using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Settings
{
    /// <summary>
    /// Picks a full or a selective run.
    /// </summary>
    public partial class RunSyncPickerView : BaseWindow
    {
        public RunSyncPickerView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
