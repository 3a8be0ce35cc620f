using System;
using System.ComponentModel;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.UIResources
{
    /// <summary>
    /// The window every dialog of the settings programs derives from: its own title bar drags it
    /// (<see cref="SafeDragMove"/>), and it closes when its view model sets DialogResult.
    /// </summary>
    public class BaseWindow : Window
    {
        public BaseWindow()
        {
            DataContextChanged += OnDataContextChanged;
        }

        /// <summary>
        /// Drags the window from a left-button press on its title bar. DragMove throws when the
        /// button is already up, so the press is checked first.
        /// </summary>
        protected void SafeDragMove(MouseButtonEventArgs e)
        {
            if (e.ChangedButton == MouseButton.Left && e.LeftButton == MouseButtonState.Pressed)
            {
                try
                {
                    DragMove();
                }
                catch (InvalidOperationException)
                {
                }
            }
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            if (e.OldValue is INotifyPropertyChanged oldViewModel)
                oldViewModel.PropertyChanged -= ViewModel_PropertyChanged;
            if (e.NewValue is INotifyPropertyChanged newViewModel)
                newViewModel.PropertyChanged += ViewModel_PropertyChanged;
        }

        private void ViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (e.PropertyName != nameof(DialogResult))
                return;
            // The view models' base class holds DialogResult; read it by name so any view model
            // that offers it closes its window.
            if (!(sender.GetType().GetProperty(nameof(DialogResult))?.GetValue(sender) is bool result))
                return;
            try
            {
                // Setting DialogResult closes a window shown with ShowDialog.
                DialogResult = result;
            }
            catch (InvalidOperationException)
            {
                // A window shown with Show has no dialog result; it is closed instead.
                Close();
            }
        }
    }
}
