/*
 * Code-behind for a window with two rule text boxes, where Ctrl plus mouse wheel zooms the text by
 * running font-size commands on the ApplicabilityRulesViewModel. The wheel handler is attached on
 * Loaded and detached on Unloaded, so zoom works only while the view is in the visual tree. The
 * header lets the user drag the window.
 */
using CalteVan.UIResources;
using CalteVan.ViewModel;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.View
{
    public partial class ApplicabilityRulesView : BaseWindow
    {
        public ApplicabilityRulesView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Any positive Delta, such as 120 for one notch up, increases the font, and zero or
        /// negative decreases it. Handling the preview event stops the text box from also scrolling
        /// during a zoom. Without Ctrl, or without this view model as DataContext, the wheel
        /// scrolls normally.
        /// </summary>
        private void TextBox_PreviewMouseWheel(object sender, MouseWheelEventArgs e)
        {
            if (Keyboard.Modifiers == ModifierKeys.Control)
            {
                if (DataContext is ApplicabilityRulesViewModel viewModel)
                {
                    if (e.Delta > 0)
                    {
                        viewModel.IncreaseFontSizeCommand.Execute(null);
                    }
                    else
                    {
                        viewModel.DecreaseFontSizeCommand.Execute(null);
                    }
                    e.Handled = true;
                }
            }
        }

        private void ApplicabilityRulesView_Loaded(object sender, RoutedEventArgs e)
        {
            // Subscribe to mouse wheel events for zoom functionality
            InstalledRuleTextBox.PreviewMouseWheel += TextBox_PreviewMouseWheel;
            InstallableRuleTextBox.PreviewMouseWheel += TextBox_PreviewMouseWheel;
        }

        private void ApplicabilityRulesView_Unloaded(object sender, RoutedEventArgs e)
        {
            // Unsubscribe to prevent memory leaks
            InstalledRuleTextBox.PreviewMouseWheel -= TextBox_PreviewMouseWheel;
            InstallableRuleTextBox.PreviewMouseWheel -= TextBox_PreviewMouseWheel;
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }
    }
}
