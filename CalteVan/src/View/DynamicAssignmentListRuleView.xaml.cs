using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Edits a dynamic assignment rule that picks values from a list (severities, classifications).
    /// </summary>
    public partial class DynamicAssignmentListRuleView : BaseWindow
    {
        public DynamicAssignmentListRuleView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
