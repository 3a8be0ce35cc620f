using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// The user experience options of a ConfigMgr application, shown through AppUserExperienceContent.
    /// </summary>
    public partial class AppUserExperience : BaseWindow
    {
        public AppUserExperience()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
