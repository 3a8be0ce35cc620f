using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConflictingProcess;

namespace CalteVan.View.ConflictingProcess
{
    /// <summary>
    /// Interaction logic for ConflictingProcessGlobalSettingsView.xaml
    /// </summary>
    public partial class ConflictingProcessGlobalSettingsView : BaseWindow
    {
        public ConflictingProcessGlobalSettingsView()
        {
            InitializeComponent();
            
            // Register for focus changes to keep the focused property tracking current
            this.PreviewGotKeyboardFocus += OnPreviewGotKeyboardFocus;
        }

        /// <summary>
        /// Chains to the parameterless constructor so the markup and the focus hook are set up
        /// before the DataContext is assigned.
        /// </summary>
        public ConflictingProcessGlobalSettingsView(ConflictingProcessGlobalSettingsViewModel viewModel) : this()
        {
            this.DataContext = viewModel;
        }

        /// <summary>
        /// Gets the ViewModel from DataContext.
        /// </summary>
        public ConflictingProcessGlobalSettingsViewModel ViewModel => DataContext as ConflictingProcessGlobalSettingsViewModel;

        #region Window Event Handlers

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }

        #endregion

        #region Focus Tracking Helpers

        /// <summary>
        /// Handles preview keyboard focus to update focused property tracking.
        /// </summary>
        private void OnPreviewGotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Only handle TextBoxes that carry no property name in their tag
            if (e.NewFocus is TextBox tb && string.IsNullOrEmpty(tb.Tag as string))
            {
                // Clear focused property if focusing something without a tag
                ViewModel?.SetFocusedProperty(null, -1);
            }
        }

        /// <summary>
        /// Handles TextBox GotFocus event to track the focused property and caret position.
        /// </summary>
        private void TextBox_GotFocus(object sender, RoutedEventArgs e)
        {
            if (sender is TextBox textBox && ViewModel != null)
            {
                var propertyName = textBox.Tag as string;
                
                // Set tracking information for when binding updates complete
                if (!string.IsNullOrEmpty(propertyName))
                {
                    ViewModel.SetFocusedProperty(propertyName, textBox.CaretIndex);
                    
                    // Handle caret position changes (when user clicks within existing text)
                    textBox.SelectionChanged -= TextBox_SelectionChanged;
                    textBox.SelectionChanged += TextBox_SelectionChanged;
                }
            }
        }

        /// <summary>
        /// Handles TextBox selection changes to track caret position.
        /// </summary>
        private void TextBox_SelectionChanged(object sender, RoutedEventArgs e)
        {
            // Keeps the stored caret index current as the user clicks or moves inside the text
            // after focus.
            if (sender is TextBox textBox && ViewModel != null)
            {
                var propertyName = textBox.Tag as string;
                if (!string.IsNullOrEmpty(propertyName))
                {
                    ViewModel.SetFocusedProperty(propertyName, textBox.CaretIndex);
                }
            }
        }

        #endregion
    }
}
