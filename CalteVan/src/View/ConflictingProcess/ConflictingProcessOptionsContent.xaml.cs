/*
 * Makes every RadioButton inside the control re-read its bound IsChecked value. This happens once
 * on Loaded and again, deferred, after each DataContext change. A recursive walk of the visual
 * tree finds the buttons and calls UpdateTarget on each IsChecked binding. Buttons without such a
 * binding are left untouched.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Media;
using System.Windows.Threading;

namespace CalteVan.View.ConflictingProcess
{
    public partial class ConflictingProcessOptionsContent : UserControl
    {
        public ConflictingProcessOptionsContent()
        {
            InitializeComponent();
            DataContextChanged += OnDataContextChanged;
            Loaded += OnLoaded;
        }

        private void OnDataContextChanged(object sender, DependencyPropertyChangedEventArgs e)
        {
            // Queued at Loaded priority, so it runs after pending data-binding and render work for
            // the new DataContext.
            Dispatcher.BeginInvoke(DispatcherPriority.Loaded, new System.Action(() => RefreshRadioButtonBindings(this)));
        }

        private void OnLoaded(object sender, RoutedEventArgs e)
        {
            RefreshRadioButtonBindings(this);
        }

        private static void RefreshRadioButtonBindings(DependencyObject root)
        {
            int count = VisualTreeHelper.GetChildrenCount(root);
            for (int i = 0; i < count; i++)
            {
                DependencyObject child = VisualTreeHelper.GetChild(root, i);
                if (child is RadioButton radioButton)
                {
                    BindingExpression expression = BindingOperations.GetBindingExpression(radioButton, RadioButton.IsCheckedProperty);
                    expression?.UpdateTarget();
                }

                // Recurses into every child, including radio buttons, so nested buttons at any
                // depth are reached.
                RefreshRadioButtonBindings(child);
            }
        }
    }
}
