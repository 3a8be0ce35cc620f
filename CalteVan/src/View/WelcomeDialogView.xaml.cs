/*
 * Code-behind for a dialog window that, after loading, activates itself and puts keyboard focus on
 * its GotItButton, and lets the user drag it by the header.
 */
using CalteVan.UIResources;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class WelcomeDialogView : BaseWindow
    {
        public WelcomeDialogView()
        {
            InitializeComponent();
            Loaded += WelcomeDialogView_Loaded;
        }

        private void WelcomeDialogView_Loaded(object sender, RoutedEventArgs e)
        {
            Activate();
            // The null-conditional skips focusing when the GotItButton field has not been set.
            GotItButton?.Focus();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
