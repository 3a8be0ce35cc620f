using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune.AssignmentManager
{
    /// <summary>
    /// Edits one Intune assignment.
    /// </summary>
    public partial class AssignmentEditorView : BaseWindow
    {
        public AssignmentEditorView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
