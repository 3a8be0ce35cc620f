using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Edits one dynamic assignment rule.
    /// </summary>
    public partial class IntuneDynamicAssignmentRuleView : BaseWindow
    {
        public IntuneDynamicAssignmentRuleView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
