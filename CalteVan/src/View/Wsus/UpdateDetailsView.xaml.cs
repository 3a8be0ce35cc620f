/*
 * Code-behind that loads the window's XAML and lets a left-button press on the header drag the
 * window with DragMove.
 */
using System.Windows;
using System.Windows.Input;
using CalteVan.UIResources;
using CalteVan.ViewModel.Wsus;

namespace CalteVan.View.Wsus
{
    /// <summary>
    /// Interaction logic for UpdateDetailsView.xaml
    /// </summary>
    public partial class UpdateDetailsView : BaseWindow
    {
        public UpdateDetailsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left)
                this.DragMove();
        }
    }
}
