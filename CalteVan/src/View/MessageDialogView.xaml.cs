/*
 * Code-behind for a dialog window that, once loaded, activates itself and moves keyboard focus to
 * the default button named by its MessageDialogViewModel, and lets the user drag it by the header.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class MessageDialogView : BaseWindow
    {
        public MessageDialogView()
        {
            InitializeComponent();
            // Focus is set in Loaded rather than in the constructor because the window and its
            // buttons must exist on screen before Activate and Focus can take effect.
            Loaded += MessageDialogView_Loaded;
        }

        private void MessageDialogView_Loaded(object sender, System.Windows.RoutedEventArgs e)
        {
            Activate();
            Focus();

            if (DataContext is MessageDialogViewModel vm)
            {
                // The flags are checked in the order Ok, Yes, No, Cancel, and the first one whose
                // button is visible wins; if none match, or the DataContext is another type, focus
                // stays on the window itself.
                if (vm.IsOkDefault && OkButton.Visibility == Visibility.Visible)
                    OkButton.Focus();
                else if (vm.IsYesDefault && YesButton.Visibility == Visibility.Visible)
                    YesButton.Focus();
                else if (vm.IsNoDefault && NoButton.Visibility == Visibility.Visible)
                    NoButton.Focus();
                else if (vm.IsCancelDefault && CancelButton.Visibility == Visibility.Visible)
                    CancelButton.Focus();
            }
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }

    }
}
