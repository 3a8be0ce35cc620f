using System.Linq;
using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Input;

using CalteVan.Controls;

namespace CalteVan.View
{
    public partial class AdvancedOptions : UserControl
    {
        public AdvancedOptions()
        {
            InitializeComponent();
        }

        // When a rail radio button is checked, it becomes the only tab stop in the rail.
        private void CategoryRailButton_Checked(object sender, RoutedEventArgs e)
        {
            // Checked can fire during XAML loading before all rail buttons exist, so tab stops are
            // only updated once the control is loaded.
            if (!IsLoaded || sender is not RadioButton checkedCategory)
            {
                return;
            }

            foreach (RadioButton category in CategoryRail.Children.OfType<RadioButton>())
            {
                // Only the checked category stays a tab stop; Tab enters the rail once and the
                // arrows move within it.
                category.IsTabStop = ReferenceEquals(category, checkedCategory);
            }
        }

        // Arrow Up/Down checks and focuses the previous or next visible, enabled
        // category in the rail; other keys are left alone.
        private void CategoryRail_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key != Key.Up && e.Key != Key.Down)
            {
                return;
            }

            // Hidden and disabled categories are left out, so the arrows skip over them.
            var categories = CategoryRail.Children.OfType<RadioButton>()
                .Where(category => category.Visibility == Visibility.Visible && category.IsEnabled)
                .ToList();

            // The focused radio button is used first, then the checked one; if focus is outside
            // the list, IndexOf gives -1 and the key is ignored.
            RadioButton current = Keyboard.FocusedElement as RadioButton
                ?? categories.FirstOrDefault(category => category.IsChecked == true);
            int currentIndex = categories.IndexOf(current);

            int targetIndex = ResolveCategoryIndex(currentIndex, categories.Count, e.Key);
            if (targetIndex < 0)
            {
                return;
            }

            // The arrow is consumed even at either end of the list, so focus stays in the rail.
            e.Handled = true;
            if (targetIndex == currentIndex)
            {
                return;
            }

            RadioButton target = categories[targetIndex];
            target.IsChecked = true;
            target.Focus();
        }

        // Returns the index an arrow key moves to, clamped to the list bounds,
        // or -1 when there is no current category.
        internal static int ResolveCategoryIndex(int currentIndex, int categoryCount, Key key)
        {
            // A negative index or an empty list yields -1 so the caller ignores the key.
            if (currentIndex < 0 || categoryCount <= 0)
            {
                return -1;
            }

            if (key == Key.Up)
            {
                // Clamped at the ends instead of wrapping: Up from 0 stays 0, and Down from 4 of 5
                // stays 4.
                return System.Math.Max(0, currentIndex - 1);
            }

            if (key == Key.Down)
            {
                return System.Math.Min(categoryCount - 1, currentIndex + 1);
            }

            // Any other key returns the index unchanged.
            return currentIndex;
        }

        protected override AutomationPeer OnCreateAutomationPeer() => new PaneAutomationPeer(this);
    }
}
