using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune.AssignmentManager
{
    /// <summary>
    /// Picks Entra ID groups for an assignment.
    /// </summary>
    public partial class EntraIDGroupSelectorView : BaseWindow
    {
        public EntraIDGroupSelectorView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
