using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune.AssignmentManager
{
    /// <summary>
    /// Picks the Intune assignment filters.
    /// </summary>
    public partial class FilterEditorView : BaseWindow
    {
        public FilterEditorView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
