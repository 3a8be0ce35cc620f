/*
 * Code-behind for a user control that only loads its XAML layout.
 */
using CalteVan.UIResources;
using System.Windows.Controls;
using CalteVan.ViewModel;

namespace CalteVan.View
{
    public partial class ManageMstFileContent : UserControl
    {
        public ManageMstFileContent()
        {
            InitializeComponent();
        }
    }
}
