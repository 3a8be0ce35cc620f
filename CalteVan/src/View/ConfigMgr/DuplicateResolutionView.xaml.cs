/*
 * Code-behind for the duplicate resolution window. Filter radio buttons push a ResolveReason into
 * the view model, Tab-focused text boxes select their text, and the header drags the window.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using Microsoft.Win32;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigMgr;
using TordeNia.ConfigMgr;

namespace CalteVan.View.ConfigMgr
{    
    public partial class DuplicateResolutionView : BaseWindow
    {
        public DuplicateResolutionView()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Handles radio button filter selection
        /// </summary>
        private void FilterRadioButton_Checked(object sender, RoutedEventArgs e)
        {
            if (sender is RadioButton radioButton)
            {
                if (DataContext is DuplicateResolutionViewModel viewModel)
                {
                    // Get the ResolveReason from the Tag property
                    if (radioButton.Tag != null && int.TryParse(radioButton.Tag.ToString(), out int tagValue))
                    {
                        viewModel.SelectedFilter = (ResolveReason)tagValue;
                    }
                }
            }
        }

        private void TextBox_KeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Selects all text only when focus arrives while Tab is held, so a mouse click still
            // places the caret where clicked.
            if (e.KeyboardDevice.IsKeyDown(Key.Tab))
            {
                ((TextBox)sender).SelectAll();
            }
        }

        private void DataGrid_KeyDown(object sender, KeyEventArgs e)
        {
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Only the left button starts a drag; ChangedButton is checked here rather than the
            // button state.
            if (e.ChangedButton == MouseButton.Left)
            {
                DragMove();
            }
        }
    }
}
