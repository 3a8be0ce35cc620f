/*
 * User control for managing SCCM content distribution; its code-behind only builds the
 * XAML-defined layout.
 */
namespace CalteVan.View.ConfigMgr
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for ManageSccmContentDistributionContent.xaml.
    /// </summary>
    public partial class ManageSccmContentDistributionContent : UserControl
    {
        public ManageSccmContentDistributionContent()
        {
            this.InitializeComponent();
        }
    }
}
