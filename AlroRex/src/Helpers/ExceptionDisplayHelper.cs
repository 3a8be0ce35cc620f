using System;
using System.Text;
using System.Windows.Forms;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Helpers
{
    /// <summary>
    /// Helper class for displaying exception messages to users with optional logging and help URL
    /// </summary>
    public static class ExceptionDisplayHelper
    {
        private const string DefaultTitle = "Error";
        /// <summary>
        /// Only the default value of the title parameter below is used from these constants.
        /// </summary>
        private const string DefaultHelpUrl = "https://docs.example";

        /// <summary>
        /// Displays an exception message to the user in a message box
        /// </summary>
        /// <param name="ex">The exception to display</param>
        /// <param name="title">The title of the message box</param>
        /// <param name="helpUrl">Optional help URL to open when user clicks Help button</param>
        /// <param name="logger">Optional logger to log the exception</param>
        public static void DisplayExceptionMessage( Exception ex, string title = DefaultTitle, string helpUrl = null, VelverenLogger logger = null )
        {
            if (ex == null)
                return;

            var message = BuildExceptionMessage(ex);

            // Log the exception
            logger?.LogException("Displaying exception to user", ex);

            // Show message box with optional help button
            if (!string.IsNullOrWhiteSpace(helpUrl))
            {
                // This overload shows a Help button that opens helpUrl. The 0 passes no extra
                // MessageBoxOptions.
                MessageBox.Show(
                    message,
                    title,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1,
                    0,
                    helpUrl);
            }
            else
            {
                MessageBox.Show(
                    message,
                    title,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Displays an exception message with a custom help URL
        /// </summary>
        /// <param name="ex">The exception to display</param>
        /// <param name="contextMessage">Additional context about where the error occurred</param>
        /// <param name="title">The title of the message box</param>
        /// <param name="helpUrl">Optional help URL to open when user clicks Help button</param>
        /// <param name="logger">Optional logger to log the exception</param>
        public static void DisplayExceptionMessage( Exception ex, string contextMessage, string title = DefaultTitle, string helpUrl = null, VelverenLogger logger = null )
        {
            if (ex == null)
                return;

            var message = new StringBuilder();
            if (!string.IsNullOrWhiteSpace(contextMessage))
            {
                message.AppendLine(contextMessage);
                message.AppendLine();
            }

            message.Append(BuildExceptionMessage(ex));

            // Log the exception
            logger?.LogException(contextMessage ?? "Displaying exception to user", ex);

            // Show message box with optional help button
            if (!string.IsNullOrWhiteSpace(helpUrl))
            {
                MessageBox.Show(
                    message.ToString(),
                    title,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error,
                    MessageBoxDefaultButton.Button1,
                    0,
                    helpUrl);
            }
            else
            {
                MessageBox.Show(
                    message.ToString(),
                    title,
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Builds a formatted exception message including all inner exceptions
        /// </summary>
        public static string BuildExceptionMessage(Exception ex)
        {
            if (ex == null)
                return string.Empty;

            var message = new StringBuilder();
            message.Append(ex.Message);

            var innerEx = ex.InnerException;
            if (innerEx != null)
            {
                message.AppendLine();
                message.AppendLine();
                message.Append("Inner exception: ");
                message.Append(innerEx.Message);

                // Add a couple more levels of inner exceptions if needed
                var count = 0;
                // The count limit keeps the dialog short when the exception chain is long.
                while (innerEx.InnerException != null && count < 3)
                {
                    innerEx = innerEx.InnerException;
                    message.AppendLine();
                    message.Append($"  ? {innerEx.Message}");
                    count++;
                }

                // This is reached only when the loop stopped at the limit while more inner
                // exceptions were still left.
                if (innerEx.InnerException != null)
                {
                    message.AppendLine();
                    message.Append("  ? (additional inner exceptions omitted)");
                }
            }

            return message.ToString();
        }

        /// <summary>
        /// Displays a warning message (non-critical)
        /// </summary>
        public static void DisplayWarning(Exception ex, string title = "Warning", VelverenLogger logger = null )
        {
            if (ex == null)
                return;

            var message = BuildExceptionMessage(ex);
            logger?.LogException("Displaying warning to user", ex);

            MessageBox.Show(
                message,
                title,
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning);
        }

        /// <summary>
        /// Displays an exception with options to continue or cancel
        /// </summary>
        /// <returns>True if user chose to continue, false if cancel</returns>
        public static bool DisplayExceptionAndAskToContinue( Exception ex, string contextMessage, string title = DefaultTitle, VelverenLogger logger = null )
        {
            if (ex == null)
                return true;

            var message = new StringBuilder();
            if (!string.IsNullOrWhiteSpace(contextMessage))
            {
                message.AppendLine(contextMessage);
                message.AppendLine();
            }

            message.Append(BuildExceptionMessage(ex));
            message.AppendLine();
            message.AppendLine();
            message.Append("Do you want to continue?");

            // Log the exception
            logger?.LogException(contextMessage ?? "Exception occurred, asking user to continue", ex);

            // No is the default button, so pressing Enter chooses not to continue.
            var result = MessageBox.Show(
                message.ToString(),
                title,
                MessageBoxButtons.YesNo,
                MessageBoxIcon.Error,
                MessageBoxDefaultButton.Button2);

            return result == DialogResult.Yes;
        }
    }
}
