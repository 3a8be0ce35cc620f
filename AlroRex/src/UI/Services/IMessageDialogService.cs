/*
 * Declares the dialog contract for the UI. It has plain Show overloads and error, question,
 * warning and information variants that return MessageDialogResult, viewer methods that return
 * nothing, and ShowInput overloads that return the entered string. Longer overloads add one
 * optional piece each: a more-info URL, formatted text, or an expander made of a header and string
 * pairs. Only ShowQuestionWithSuppression returns SuppressibleDialogResult, and the caller must
 * store that result itself.
 */
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace AlroRex.UI.Services
{
    public interface IMessageDialogService
    {
        /// <summary>
        /// No caption or button is passed, so the implementation chooses both.
        /// </summary>
        MessageDialogResult Show(string messageText);
        /// <summary>
        /// Leaving out button gives MessageDialogButton.OK through the default parameter.
        /// </summary>
        MessageDialogResult Show(string messageText, string caption, MessageDialogButton button = MessageDialogButton.OK);
        MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string moreInfoUrl);
        MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText);
        /// <summary>
        /// Each expander item is a pair of strings shown under expanderHeader.
        /// </summary>
        MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string expanderHeader, IEnumerable<KeyValuePair<string, string>> expanderItems);

        /// <summary>Error styling.</summary>
        MessageDialogResult ShowError(string messageText, string caption = "Error", MessageDialogButton button = MessageDialogButton.OK);
        /// <summary>
        /// This overload has no defaults, so caller must pass caption and button; shorter overload
        /// supplies "Error" and OK.
        /// </summary>
        MessageDialogResult ShowError(string messageText, string caption, MessageDialogButton button, string moreInfoUrl);

        /// <summary>Question styling.</summary>
        MessageDialogResult ShowQuestion(string messageText, string caption, MessageDialogButton button = MessageDialogButton.YesNo);
        /// <summary>
        /// Shorter question overload defaults to YesNo, while this one needs every argument.
        /// </summary>
        MessageDialogResult ShowQuestion(string messageText, string caption, MessageDialogButton button, string moreInfoUrl);

        /// <summary>
        /// Question dialog with a "Do not show this message again." checkbox before the standard
        /// buttons. The consumer persists the return value to suppress future prompts.
        /// When <paramref name="moreInfoUrl"/> is provided, a "Learn more" hyperlink is shown
        /// between the suppression checkbox and the action buttons.
        /// </summary>
        SuppressibleDialogResult ShowQuestionWithSuppression(
            string messageText,
            string caption,
            MessageDialogButton button,
            string doNotShowAgainText,
            string moreInfoUrl = null);

        /// <summary>
        /// Warnings default to OK, unlike questions, which default to YesNo.
        /// </summary>
        MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button = MessageDialogButton.OK);
        MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string moreInfoUrl);
        MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText);
        MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string expanderHeader, IEnumerable<KeyValuePair<string, string>> expanderItems);

        /// <summary>
        /// Warning dialog with two caller-supplied button labels in place of Yes/No.
        /// </summary>
        MessageDialogResult ShowWarningWithCustomButtons(string messageText, string caption, string yesButtonText, string noButtonText);
        /// <summary>
        /// moreInfoUrl defaults to null here, so message and caption are enough to call it.
        /// </summary>
        MessageDialogResult ShowInformation(string messageText, string caption, MessageDialogButton button = MessageDialogButton.OK, string moreInfoUrl = null);
        MessageDialogResult ShowInformation(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText);
        /// <summary>
        /// Viewer methods return void, so the caller gets no result; title may be omitted.
        /// </summary>
        void ShowTextViewer(string text, string title = null);
        void ShowScriptViewer(string scriptContent, string title = null);
        void ShowList(IEnumerable<string> items, string title = null);
        void ShowWelcome(string versionText, string releaseNotesUrl, string callToActionText = null);
        /// <summary>
        /// defaultValue is optional only in this overload; every longer ShowInput overload requires
        /// it.
        /// </summary>
        string ShowInput(string title, string prompt, string defaultValue = "");
        /// <summary>
        /// validationFunc takes the entered string and returns a string.
        /// </summary>
        string ShowInput(string title, string prompt, string defaultValue, System.Func<string, string> validationFunc);
        /// <summary>
        /// helpItems must be a List&lt;string&gt;, not any IEnumerable as ShowList accepts.
        /// </summary>
        string ShowInput(string title, string prompt, string defaultValue, List<string> helpItems);
        /// <summary>
        /// Combines validation and help items; all five arguments are required.
        /// </summary>
        string ShowInput(string title, string prompt, string defaultValue, System.Func<string, string> validationFunc, List<string> helpItems);
    }
}
