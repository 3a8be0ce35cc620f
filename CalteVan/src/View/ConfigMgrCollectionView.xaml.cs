using System.Windows;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for ConfigMgrCollectionView.xaml
    /// </summary>
    public partial class ConfigMgrCollectionView : Window
    {
        /// <summary>
        /// Dialog window whose behaviour is supplied entirely by the DataContext set by the caller.
        /// </summary>
        public ConfigMgrCollectionView()
        {
            InitializeComponent();
        }
    }
}
