using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Edits the title filter of a dynamic assignment rule.
    /// </summary>
    public partial class DynamicAssignmentRuleTitleView : BaseWindow
    {
        public DynamicAssignmentRuleTitleView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
