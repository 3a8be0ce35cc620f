using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Settings
{
    /// <summary>
    /// Shows the settings another user saved meanwhile: keep mine or take theirs.
    /// </summary>
    public partial class SettingsConflictView : BaseWindow
    {
        public SettingsConflictView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
