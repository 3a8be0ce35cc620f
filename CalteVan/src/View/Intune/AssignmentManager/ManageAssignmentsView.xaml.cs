using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune.AssignmentManager
{
    /// <summary>
    /// The Intune assignments of a product.
    /// </summary>
    public partial class ManageAssignmentsView : BaseWindow
    {
        public ManageAssignmentsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
