using System.Windows.Controls;

namespace CalteVan.View.SaaS
{
    /// <summary>
    /// Interaction logic for ManageConnectionView.xaml
    /// </summary>
    public partial class ManageConnectionView : UserControl
    {
        public ManageConnectionView()
        {
            // Has no logic beyond loading its markup.
            InitializeComponent();
        }
    }
}
