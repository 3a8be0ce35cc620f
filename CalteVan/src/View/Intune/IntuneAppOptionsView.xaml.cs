using System.Windows.Input;
using CalteVan.UIResources;

namespace CalteVan.View.Intune
{
    /// <summary>
    /// The Intune options of a product.
    /// </summary>
    public partial class IntuneAppOptionsView : BaseWindow
    {
        public IntuneAppOptionsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
