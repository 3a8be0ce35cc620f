/*
 * Shows modal message, input, viewer and welcome dialogs built by the injected factory, and reads
 * the user's choice back from each dialog's view model. Most message overloads funnel into one
 * core routine. That routine moves onto the UI dispatcher, saves the clipboard text, picks a
 * default button from the icon and button set, and shows the dialog. It then puts keyboard focus
 * back and restores the saved clipboard text if the dialog left something unrelated there. The
 * overloads differ only in the icon, link, suppression, expander or formatting arguments they
 * pass. The custom-button warning repeats the dispatcher and focus steps but leaves the clipboard
 * untouched.
 */
using System;
using System.Collections.Generic;
using System.Windows;
using System.Windows.Input;
using AlroRex.UI.Services;
using static PelbeFen.Enums;
using CalteVan.DI;
using CalteVan.ViewModel;

namespace CalteVan.View.Services
{
    public class MessageDialogService : IMessageDialogService
    {
        /// <summary>
        /// Creates every dialog window this service shows; every public method depends on it.
        /// </summary>
        private readonly ISubFormFactory _subFormFactory;

        public MessageDialogService(ISubFormFactory subFormFactory)
        {
            _subFormFactory = subFormFactory;
        }

        /// <summary>
        /// For a Question or Warning icon with YesNo, YesNoCancel or OKCancel, Button2 starts as
        /// the default. Everything else gets Button1, including an OK-only set and the Information
        /// and Error icons. Example: Warning with OKCancel gives Button2; Error with YesNo gives
        /// Button1.
        /// </summary>
        private MessageDialogDefaultButton DetermineDefaultButton(MessageDialogImage icon, MessageDialogButton button)
        {
            if (icon == MessageDialogImage.Question || icon == MessageDialogImage.Warning)
            {
                if (button == MessageDialogButton.YesNo || button == MessageDialogButton.YesNoCancel || button == MessageDialogButton.OKCancel)
                    return MessageDialogDefaultButton.Button2;
            }
            return MessageDialogDefaultButton.Button1;
        }

        /// <summary>
        /// Passes a null suppression text to the full routine and returns only the Result part,
        /// discarding DoNotShowAgain.
        /// </summary>
        private MessageDialogResult ShowDialogPreservingClipboard(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon = MessageDialogImage.None,
            MessageDialogDefaultButton? defaultButton = null, string moreInfoUrl = null)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, icon, defaultButton, moreInfoUrl, null).Result;
        }

        private SuppressibleDialogResult ShowDialogPreservingClipboard(string messageText, string caption, MessageDialogButton button, MessageDialogImage icon,
            MessageDialogDefaultButton? defaultButton, string moreInfoUrl, string suppressionText,
            string expanderHeader = null, IReadOnlyList<KeyValuePair<string, string>> expanderItems = null,
            bool enableFormattedText = false)
        {
            // WPF windows must be created and shown on the UI thread. From any other thread the
            // method re-enters itself through Dispatcher.Invoke, which blocks the caller until the
            // dialog closes and returns its result.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                return Application.Current.Dispatcher.Invoke(() =>
                    ShowDialogPreservingClipboard(messageText, caption, button, icon, defaultButton, moreInfoUrl, suppressionText, expanderHeader, expanderItems, enableFormattedText));
            }

            // clipboardHadText and clipboardText hold the clipboard text from before the dialog,
            // so it can be compared and restored afterwards.
            string clipboardText = null;
            bool clipboardHadText = false;
            try
            {
                // If clipboard access throws here, nothing is saved and the later restore step is
                // skipped.
                if (Clipboard.ContainsText())
                {
                    clipboardHadText = true;
                    clipboardText = Clipboard.GetText();
                }
            }
            catch
            {
                // Ignore — clipboard may be temporarily locked by another process.
            }

            // An explicit defaultButton always wins; only a null argument falls back to the
            // icon-and-button rule.
            MessageDialogDefaultButton finalDefaultButton = defaultButton ?? DetermineDefaultButton(icon, button);

            // Captured before the modal window steals focus, so the caller's control can get it
            // back once the dialog closes.
            var focusBeforeDialog = Keyboard.FocusedElement;

            var dialog = _subFormFactory.CreateMessageDialogView(
                messageText, caption, button, icon,
                finalDefaultButton, moreInfoUrl, suppressionText,
                expanderHeader, expanderItems, enableFormattedText);
            // Blocks until the user closes the dialog.
            dialog.ShowDialog();
            // If the dialog's DataContext is not a MessageDialogViewModel, the result is None and
            // the suppression flag is false.
            var result = (dialog.DataContext as MessageDialogViewModel)?.Result ?? MessageDialogResult.None;
            var isSuppressionChecked = (dialog.DataContext as MessageDialogViewModel)?.IsSuppressionChecked ?? false;

            // Focus returns only if the element is still visible and focusable; otherwise focus
            // stays where the closing dialog left it.
            if (focusBeforeDialog is UIElement element && element.IsVisible && element.Focusable)
            {
                Keyboard.Focus(focusBeforeDialog);
            }

            try
            {
                // A restore is attempted only when non-empty text was on the clipboard before the
                // dialog.
                if (clipboardHadText && !string.IsNullOrEmpty(clipboardText))
                {
                    bool needsRestore = false;
                    // If the clipboard no longer holds text, the saved text is put back.
                    if (!Clipboard.ContainsText())
                    {
                        needsRestore = true;
                    }
                    else
                    {
                        string currentText = Clipboard.GetText();
                        // Text equal to the message is kept, so copying the message from the
                        // dialog survives. Example: saved "abc" with message "Disk full": a
                        // clipboard of "Disk full" stays, "xyz" is replaced by "abc".
                        if (currentText != clipboardText && currentText != messageText)
                        {
                            needsRestore = true;
                        }
                    }

                    if (needsRestore)
                    {
                        Clipboard.SetText(clipboardText);
                    }
                }
            }
            catch
            {
                // Ignore — clipboard may be temporarily locked by another process.
            }

            // DoNotShowAgain carries the checkbox state; it is only meaningful when a suppression
            // text made the checkbox appear.
            return new SuppressibleDialogResult { Result = result, DoNotShowAgain = isSuppressionChecked };
        }

        /// <summary>
        /// Uses an empty caption, a single OK button and the Information icon.
        /// </summary>
        public MessageDialogResult Show(string messageText)
        {
            return ShowDialogPreservingClipboard(messageText, string.Empty, MessageDialogButton.OK, MessageDialogImage.Information);
        }

        public MessageDialogResult Show(string messageText, string caption, MessageDialogButton button)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Information);
        }

        public MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string moreInfoUrl)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Information, null, moreInfoUrl);
        }

        /// <summary>
        /// Calls the full routine directly because the short overload has no enableFormattedText
        /// parameter; the suppression and expander arguments stay null.
        /// </summary>
        public MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Information, null, moreInfoUrl, null, null, null, enableFormattedText).Result;
        }

        public MessageDialogResult Show(string messageText, string caption, MessageDialogButton button, string expanderHeader, IEnumerable<KeyValuePair<string, string>> expanderItems)
        {
            // Copies the items into a List first, so the sequence is enumerated once and handed on
            // as a read-only list; a null argument stays null.
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Information, null, null, null, expanderHeader, expanderItems != null ? new List<KeyValuePair<string, string>>(expanderItems) : null).Result;
        }

        public MessageDialogResult ShowError(string messageText, string caption, MessageDialogButton button)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Error);
        }

        public MessageDialogResult ShowError(string messageText, string caption, MessageDialogButton button, string moreInfoUrl)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Error, null, moreInfoUrl);
        }

        public MessageDialogResult ShowQuestion(string messageText, string caption, MessageDialogButton button)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Question);
        }

        public MessageDialogResult ShowQuestion(string messageText, string caption, MessageDialogButton button, string moreInfoUrl)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Question, null, moreInfoUrl);
        }

        /// <summary>
        /// The only message method that passes a suppression text, so it returns both the choice
        /// and the "do not show again" state. With the Question icon, multi-button sets default to
        /// Button2.
        /// </summary>
        public SuppressibleDialogResult ShowQuestionWithSuppression(string messageText, string caption, MessageDialogButton button, string doNotShowAgainText, string moreInfoUrl = null)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Question, null, moreInfoUrl, doNotShowAgainText);
        }

        public MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Warning);
        }

        public MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string moreInfoUrl)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Warning, null, moreInfoUrl);
        }

        public MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Warning, null, moreInfoUrl, null, null, null, enableFormattedText).Result;
        }

        public MessageDialogResult ShowWarning(string messageText, string caption, MessageDialogButton button, string expanderHeader, IEnumerable<KeyValuePair<string, string>> expanderItems)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.Warning, null, null, null, expanderHeader, expanderItems != null ? new List<KeyValuePair<string, string>>(expanderItems) : null).Result;
        }

        /// <summary>
        /// Follows its own path: it marshals to the dispatcher and restores focus like the core
        /// routine, but does not save or restore the clipboard. It always defaults to Button2.
        /// </summary>
        public MessageDialogResult ShowWarningWithCustomButtons(string messageText, string caption, string yesButtonText, string noButtonText)
        {
            if (!System.Windows.Application.Current.Dispatcher.CheckAccess())
            {
                return System.Windows.Application.Current.Dispatcher.Invoke(() =>
                    ShowWarningWithCustomButtons(messageText, caption, yesButtonText, noButtonText));
            }

            var focusBeforeDialog = System.Windows.Input.Keyboard.FocusedElement;

            var dialog = _subFormFactory.CreateCustomButtonMessageDialogView(
                messageText, caption, MessageDialogImage.Warning,
                MessageDialogDefaultButton.Button2, yesButtonText, noButtonText);
            dialog.ShowDialog();
            MessageDialogResult result = (dialog.DataContext as MessageDialogViewModel)?.Result ?? MessageDialogResult.None;

            if (focusBeforeDialog is System.Windows.UIElement element && element.IsVisible && element.Focusable)
            {
                System.Windows.Input.Keyboard.Focus(focusBeforeDialog);
            }

            return result;
        }

        /// <summary>
        /// Uses the NeutralInformation icon, unlike the Show overloads, which use Information.
        /// </summary>
        public MessageDialogResult ShowInformation(string messageText, string caption, MessageDialogButton button, string moreInfoUrl = null)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.NeutralInformation, null, moreInfoUrl);
        }

        public MessageDialogResult ShowInformation(string messageText, string caption, MessageDialogButton button, string moreInfoUrl, bool enableFormattedText)
        {
            return ShowDialogPreservingClipboard(messageText, caption, button, MessageDialogImage.NeutralInformation, null, moreInfoUrl, null, null, null, enableFormattedText).Result;
        }

        /// <summary>
        /// Unlike the message methods, the viewer and input dialogs do not marshal to the
        /// dispatcher, so they must be called on the UI thread.
        /// </summary>
        public void ShowTextViewer(string text, string title = null)
        {
            _subFormFactory.CreateTextViewerDialogView(text, title).ShowDialog();
        }

        public void ShowScriptViewer(string scriptContent, string title = null)
        {
            _subFormFactory.CreateScriptViewerDialogView(scriptContent, title).ShowDialog();
        }

        public void ShowList(IEnumerable<string> items, string title = null)
        {
            // Same factory method as ShowTextViewer, but takes a sequence of lines instead of one
            // string.
            _subFormFactory.CreateTextViewerDialogView(items, title).ShowDialog();
        }

        public void ShowWelcome(string versionText, string releaseNotesUrl, string callToActionText = null)
        {
            // Has no result to pass back, so after the marshalled call finishes it simply returns.
            if (!Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.Invoke(() => ShowWelcome(versionText, releaseNotesUrl, callToActionText));
                return;
            }
            _subFormFactory.CreateWelcomeDialogView(versionText, releaseNotesUrl, callToActionText).ShowDialog();
        }

        public string ShowInput(string title, string prompt, string defaultValue = "")
        {
            return ShowInput(title, prompt, defaultValue, null, null);
        }

        public string ShowInput(string title, string prompt, string defaultValue, Func<string, string> validationFunc)
        {
            return ShowInput(title, prompt, defaultValue, validationFunc, null);
        }

        public string ShowInput(string title, string prompt, string defaultValue, List<string> helpItems)
        {
            return ShowInput(title, prompt, defaultValue, null, helpItems);
        }

        /// <summary>
        /// Every ShowInput overload ends here, passing null for whichever of the validation
        /// function or help items it lacks.
        /// </summary>
        public string ShowInput(string title, string prompt, string defaultValue, Func<string, string> validationFunc, List<string> helpItems)
        {
            var dialog = _subFormFactory.CreateInputDialogView(title, prompt, defaultValue, validationFunc, helpItems);
            dialog.ShowDialog();

            var viewModel = dialog.DataContext as ViewModel.InputDialogViewModel;
            // The entered text is returned only when the dialog's DialogResult is true.
            // Cancelling, closing the window or a DataContext of another type yields null, which
            // callers can tell apart from an empty entry.
            return (viewModel?.DialogResult == true) ? viewModel.InputText : null;
        }
    }
}
