using CalteVan.UIResources;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for MultiSelectListView.xaml
    /// </summary>
    public partial class MultiSelectListView : BaseWindow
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
