/*
 * Code-behind for a user control whose content comes from its markup.
 */
using System.Windows.Controls;

namespace CalteVan.View
{
    public partial class ProductPauseContent : UserControl
    {
        public ProductPauseContent()
        {
            InitializeComponent();
        }
    }
}
