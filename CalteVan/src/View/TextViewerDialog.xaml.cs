/*
 * Code-behind for a dialog window that loads its markup and lets a left-button press on its header
 * drag the window by calling DragMove directly.
 */
using CalteVan.UIResources;
using System.Windows.Input;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for TextViewerDialog.xaml
    /// </summary>
    public partial class TextViewerDialog : BaseWindow
    {
        public TextViewerDialog()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left) DragMove();
        }
    }
}
