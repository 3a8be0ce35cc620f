/*
 * Runs a WPF window with two numeric text boxes, estimated runtime and max runtime, each paired
 * with an up and a down button that step its value by one. The up and down arrow keys inside a box
 * raise the matching button's Click, so keyboard and mouse share one handler. They also call the
 * button's non-public IsPressed setter through reflection, so the button looks pressed until the
 * key is released. Typed and pasted input is limited to digits, each text change moves the caret
 * to the end, and hyperlinks are handed to the operating system with any failure logged.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Navigation;
using System.Text.RegularExpressions;

namespace VelbeMex
{
    /// <summary>
    /// Interaction logic for AppUserExperience.xaml
    /// </summary>
    public partial class AppUserExperience : Window
    {
        #region Declaration

        private const int estimatedRuntimeStartValue = 5;
        private const int maxRuntimeStartValue = 120;

        #endregion Declaration

        #region Constructor

        public AppUserExperience()
        {
            InitializeComponent();
        }

        #endregion Constructor

        #region Private Methods

        /// <summary>
        /// Returns true when the text contains at least one character outside 0-9, so callers treat
        /// true as reject; for example "12" gives false and "1a" gives true.
        /// </summary>
        private static bool IsTextAllowed(string text)
        {
            Regex regex = new Regex("[^0-9]+"); //regex that matches disallowed text
            return regex.IsMatch(text);
        }

        #endregion Private Methods

        #region Event Handlers

        private void buttonDown_EstimatedRuntime_Click(object sender, RoutedEventArgs e)
        {
            // An empty box counts as 0, so pressing down on it gives "-1"; otherwise
            // Convert.ToInt32 parses the text and throws if it is outside the int range. Example:
            // "5" becomes "4".
            int currentValue = 0;
            if (textbox_EstimatedRuntime.Text != "")
            {
                currentValue = Convert.ToInt32(textbox_EstimatedRuntime.Text);

            }
            textbox_EstimatedRuntime.Text = Convert.ToString(currentValue -= 1);
        }

        private void buttonDown_MaxRuntime_Click(object sender, RoutedEventArgs e)
        {
            // Same stepping for the max runtime box; no lower bound is applied, so "0" steps to
            // "-1".
            int currentValue = 0;
            if (textbox_MaxRuntime.Text != "")
            {
                currentValue = Convert.ToInt32(textbox_MaxRuntime.Text);
            }
            textbox_MaxRuntime.Text = Convert.ToString(currentValue -= 1);
        }

        private void buttonUp_EstimatedRuntime_Click(object sender, RoutedEventArgs e)
        {
            // Empty text counts as 0, so the first press gives "1"; "9" becomes "10".
            int currentValue = 0;
            if (textbox_EstimatedRuntime.Text != "")
            {
                currentValue = Convert.ToInt32(textbox_EstimatedRuntime.Text);

            }
            textbox_EstimatedRuntime.Text = Convert.ToString(currentValue += 1);
        }

        private void buttonUp_MaxRuntime_Click(object sender, RoutedEventArgs e)
        {
            int currentValue = 0;
            if (textbox_MaxRuntime.Text != "")
            {
                currentValue = Convert.ToInt32(textbox_MaxRuntime.Text);
            }
            textbox_MaxRuntime.Text = Convert.ToString(currentValue += 1);
        }

        private void Hyperlink_RequestNavigate(object sender, RequestNavigateEventArgs e)
        {
            try
            {
                // Hands the link's absolute URI to the operating system to open; any exception is
                // only logged at Errors severity and goes no further.
                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(e.Uri.AbsoluteUri));
            }
            catch (Exception ex)
            {
                VellaRix.Logger.Write(ex.Message, VellaRix.Logger.Severity.Errors);
            }
            // Marking the event handled stops it routing further, so no enclosing element also
            // acts on the link.
            e.Handled = true;
        }

        private void textbox_EstimatedRuntime_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            //Button Up Animation
            if (e.Key == Key.Up)
            {

                // Raising Click reuses the up button's handler, so the value changes exactly as
                // with a mouse click; holding the key repeats KeyDown and steps again on each
                // repeat.
                buttonUp_EstimatedRuntime.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                // IsPressed has no public setter, so its non-public set method is found by
                // reflection and called to show the pressed look; the key-up handler sets it back
                // to false.
                buttonUp_EstimatedRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonUp_EstimatedRuntime, new object[] { true });
            }

            //Button Down Animation
            if (e.Key == Key.Down)
            {

                buttonDown_EstimatedRuntime.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                buttonDown_EstimatedRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonDown_EstimatedRuntime, new object[] { true });
            }
        }

        private void textbox_EstimatedRuntime_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            //Button Up Animation
            if (e.Key == Key.Up)
            {
                // Releasing the arrow clears the pressed look set on key-down; without this the
                // button would stay drawn as pressed.
                buttonUp_EstimatedRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonUp_EstimatedRuntime, new object[] { false });
            }

            //Button Down Animation            
            if (e.Key == Key.Down)
            {
                buttonDown_EstimatedRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonDown_EstimatedRuntime, new object[] { false });
            }
        }

        private void textbox_MaxRuntime_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            //Button Up Animation
            if (e.Key == Key.Up)
            {

                // The max runtime box repeats the same key handling against its own pair of
                // buttons.
                buttonUp_MaxRuntime.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                buttonUp_MaxRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonUp_MaxRuntime, new object[] { true });
            }

            //Button Down Animation
            if (e.Key == Key.Down)
            {

                buttonDown_MaxRuntime.RaiseEvent(new RoutedEventArgs(Button.ClickEvent));
                buttonDown_MaxRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonDown_MaxRuntime, new object[] { true });
            }
        }

        private void textbox_MaxRuntime_PreviewKeyUp(object sender, KeyEventArgs e)
        {
            //Button Up Animation
            if (e.Key == Key.Up)
            {

                buttonUp_MaxRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonUp_MaxRuntime, new object[] { false });
            }

            //Button Down Animation            
            if (e.Key == Key.Down)
            {

                buttonDown_MaxRuntime.GetType().GetMethod("set_IsPressed", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance).Invoke(buttonDown_MaxRuntime, new object[] { false });
            }
        }

        /// <summary>
        /// Cancels a paste that carries no string data, or whose string contains any non-digit, so
        /// "42" pastes while "4 2" is refused whole rather than filtered.
        /// </summary>
        private void textbox_Pasting(object sender, DataObjectPastingEventArgs e)
        {
            if (e.DataObject.GetDataPresent(typeof(String)))
            {
                String text = (String)e.DataObject.GetData(typeof(String));
                if (IsTextAllowed(text))
                {
                    e.CancelCommand();
                }
            }
            else
            {
                e.CancelCommand();
            }
        }

        private void textbox_InputValidation(object sender, TextCompositionEventArgs e)
        {
            // Setting Handled to true drops the typed text before it reaches the box; for example
            // "7" is kept and "-" is dropped.
            e.Handled = IsTextAllowed(e.Text);
        }

        private void textbox_Runtime_TextChanged(object sender, TextChangedEventArgs e)
        {
            TextBox textbox = sender as TextBox ?? textbox_MaxRuntime;
            // Puts the caret after the last character, so after a button or arrow step rewrites
            // the text, typing continues at the end.
            textbox.SelectionStart = textbox.Text.Length;

        }
        #endregion Event Handlers

    }
}
