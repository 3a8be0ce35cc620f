/*
 * Attached property that, once set true on a ComboBox, subscribes a PreviewKeyDown handler; while
 * the drop-down is open, the handler moves SelectedIndex itself for Up, Down, Home and End, closes
 * the list on Enter or Space, and scrolls the newly selected item into view. Setting it false
 * unsubscribes the handler, and on anything other than a ComboBox the property has no effect.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;


namespace CalteVan.Behaviors
{
    public static class ComboBoxBehaviors
    {
        public static readonly DependencyProperty SelectOnNavigationProperty =
            DependencyProperty.RegisterAttached(
                "SelectOnNavigation",
                typeof(bool),
                typeof(ComboBoxBehaviors),
                new PropertyMetadata(false, OnSelectOnNavigationChanged));

        public static bool GetSelectOnNavigation(DependencyObject d) =>
            (bool)d.GetValue(SelectOnNavigationProperty);

        public static void SetSelectOnNavigation(DependencyObject d, bool value) =>
            d.SetValue(SelectOnNavigationProperty, value);

        private static void OnSelectOnNavigationChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is ComboBox combo)) return;

            if (e.NewValue is bool b && b)
                combo.PreviewKeyDown += OnComboBoxPreviewKeyDown;
            else
                combo.PreviewKeyDown -= OnComboBoxPreviewKeyDown;
        }

        private static void OnComboBoxPreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Only an open drop-down is handled here; when it is closed, every key goes to the
            // ComboBox's own handling.
            if (!(sender is ComboBox combo) || !combo.IsDropDownOpen) return;

            var idx = combo.SelectedIndex;

            switch (e.Key)
            {
                case Key.Down:
                    // Clamped at the last item: with 4 items and SelectedIndex 3, Down gives
                    // Min(4, 3) = 3, so nothing changes, but the key is still marked handled
                    // below.
                    idx = Math.Min(idx + 1, combo.Items.Count - 1);
                    break;
                case Key.Up:
                    // From no selection (-1), Up gives Max(-2, 0) = 0 and so selects the first
                    // item.
                    idx = Math.Max(idx - 1, 0);
                    break;
                case Key.Home:
                    idx = 0;
                    break;
                case Key.End:
                    idx = combo.Items.Count - 1;
                    break;
                case Key.Enter:
                case Key.Space:
                    // Commit highlighted item and close
                    combo.IsDropDownOpen = false;
                    e.Handled = true;
                    return;
                default:
                    // Let other keys behave normally
                    return;
            }

            // With no items, Down gives Min(0, -1) = -1 and End gives -1, and this check skips
            // both.
            if (idx >= 0 && idx != combo.SelectedIndex)
            {
                combo.SelectedIndex = idx;

                // Ensure visible while open
                if (combo.ItemContainerGenerator.ContainerFromIndex(idx) is FrameworkElement fe)
                    fe.BringIntoView();
            }

            e.Handled = true;
        }
    }
}
