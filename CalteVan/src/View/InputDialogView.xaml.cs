/*
 * Code-behind for a single-input dialog that, once loaded, focuses the input box and selects its
 * text so that typing replaces any preset value.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View
{
    /// <summary>
    /// Interaction logic for InputDialogView.xaml
    /// </summary>
    public partial class InputDialogView : BaseWindow
    {
        public InputDialogView()
        {
            InitializeComponent();

            Loaded += InputDialogView_Loaded;
        }

        private void InputDialogView_Loaded(object sender, RoutedEventArgs e)
        {
            // Queuing at Input priority delays the focus call until work queued at higher
            // priority, such as layout and rendering, has run.
            Dispatcher.BeginInvoke(System.Windows.Threading.DispatcherPriority.Input, new Action(() =>
            {
                InputTextBox.Focus();
                InputTextBox.SelectAll();
            }));
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
