using System.Windows.Controls;

namespace CalteVan.View.Migration
{
    /// <summary>
    /// Interaction logic for MigrationView.xaml
    /// </summary>
    public partial class MigrationView : UserControl
    {
        public MigrationView()
        {
            // Has no logic beyond loading its markup.
            InitializeComponent();
        }
    }
}
