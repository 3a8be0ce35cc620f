/*
 * Code-behind for a user control that loads its XAML layout and adds no behavior of its own.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System.Windows.Controls;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for CustomAppPropertiesContent.xaml
    /// </summary>
    public partial class CustomAppPropertiesContent : UserControl
    {
        public CustomAppPropertiesContent()
        {
            InitializeComponent();
        }
    }
}
