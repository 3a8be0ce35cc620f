/*
 * Makes the Return key check an enabled radio button.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.Styles
{
    public partial class RadioButtonStyles
    {
        #region EventManagers
        private void OnRadioButtonPreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Return)
            {
                if (sender is RadioButton rb && rb.IsEnabled)
                {
                    rb.IsChecked = true;
                    // Marked handled only after checking, so Return on a disabled button still
                    // reaches other handlers.
                    e.Handled = true;
                }
            }
        }
        #endregion
    }
}
