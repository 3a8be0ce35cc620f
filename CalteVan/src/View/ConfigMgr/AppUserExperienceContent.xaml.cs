/*
 * User control for app user experience content whose code-behind only builds its XAML-defined
 * layout.
 */
namespace CalteVan.View.ConfigMgr
{
    using System.Windows;
    using System.Windows.Controls;

    /// <summary>
    /// Interaction logic for AppUserExperienceContent.xaml.
    /// </summary>
    public partial class AppUserExperienceContent : UserControl
    {
        public AppUserExperienceContent()
        {
            InitializeComponent();
        }
    }
}
