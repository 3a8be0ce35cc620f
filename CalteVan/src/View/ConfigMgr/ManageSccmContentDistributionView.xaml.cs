/*
 * Code-behind for the window that hosts SCCM content distribution management, loading its XAML
 * content and making the header draggable.
 */
namespace CalteVan.View.ConfigMgr
{
    using System.Windows.Input;

    using CalteVan.UIResources;

    /// <summary>
    /// Interaction logic for ManageSccmContentDistributionView.xaml.
    /// </summary>
    public partial class ManageSccmContentDistributionView : BaseWindow
    {
        public ManageSccmContentDistributionView()
        {
            this.InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Passes the header press to the inherited SafeDragMove helper of BaseWindow.
            this.SafeDragMove(e);
        }
    }
}
