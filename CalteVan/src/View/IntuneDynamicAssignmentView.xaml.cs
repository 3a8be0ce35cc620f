using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Lists the dynamic assignment rules of a tenant.
    /// </summary>
    public partial class IntuneDynamicAssignmentView : BaseWindow
    {
        public IntuneDynamicAssignmentView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
