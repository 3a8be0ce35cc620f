/*
 * Window built on BaseWindow that moves when its header is pressed, via SafeDragMove. ViewModel
 * returns the DataContext as ConflictingProcessOptionsViewModel, or null for any other type.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel.ConflictingProcess;
using System.Windows.Input;

namespace CalteVan.View.ConflictingProcess
{
    public partial class ConflictingProcessOptionsView : BaseWindow
    {
        public ConflictingProcessOptionsView()
        {
            InitializeComponent();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e) => SafeDragMove(e);

        public ConflictingProcessOptionsViewModel ViewModel => DataContext as ConflictingProcessOptionsViewModel;
    }
}
