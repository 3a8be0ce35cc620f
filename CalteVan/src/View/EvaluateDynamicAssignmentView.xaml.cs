using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Shows which updates a dynamic assignment rule selects.
    /// </summary>
    public partial class EvaluateDynamicAssignmentView : BaseWindow
    {
        public EvaluateDynamicAssignmentView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
