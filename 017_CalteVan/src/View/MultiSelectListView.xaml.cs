using System.Windows;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for MultiSelectListView.xaml
    /// </summary>
    public partial class MultiSelectListView : Window
    {
        /// <summary>
        /// Generic list-selection dialog; callers assign a MultiSelectListViewModel subclass as
        /// DataContext before ShowDialog.
        /// </summary>
        public MultiSelectListView()
        {
            InitializeComponent();
        }
    }
}
