using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Input;

namespace CalteVan.UIResources
{
    /// <summary>
    /// Writes the edit of the focused field through to its bound property, which a binding that
    /// updates on lost focus has not done yet.
    /// </summary>
    public static class PendingEditCommitter
    {
        /// <summary>True when the focused field in the window had a binding that was updated.</summary>
        public static bool CommitFocusedEdit(Window window)
        {
            if (!(Keyboard.FocusedElement is FrameworkElement focused) || window == null || !window.IsAncestorOf(focused))
            {
                return false;
            }

            DependencyProperty property = focused switch
            {
                TextBox _ => TextBox.TextProperty,
                ComboBox _ => ComboBox.TextProperty,
                _ => null
            };

            BindingExpression expression = property == null ? null : focused.GetBindingExpression(property);
            expression?.UpdateSource();
            return expression != null;
        }
    }
}
