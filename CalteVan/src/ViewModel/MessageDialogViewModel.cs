/*
 * Two dialog view models. The first backs a message box: Button decides which of the OK, Cancel,
 * Yes and No buttons appear, and Button together with DefaultButton picks one default. Image picks
 * the icon, the copy button and the neutral icon, and optional text turns on a more-info link, a
 * suppression checkbox and a two-column expander whose width comes from measuring its keys.
 * Computed properties have no backing fields, so each setter raises change events for the
 * properties that depend on it. The second class backs a welcome dialog with an optional version
 * line and a command that opens a release-notes URL.
 */
using System;
using System.Diagnostics;
using System.Collections.Generic;
using System.Windows.Input;
using CalteVan.UIResources;
using static PelbeFen.Enums;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// ViewModel for MessageDialog that supports MessageDialogButton enum values
    /// </summary>
    public class MessageDialogViewModel : ViewModelBase
    {
        private string _messageText;
        private string _caption;
        private MessageDialogButton _button;
        private MessageDialogResult _result;
        private MessageDialogImage _image;
        private string _moreInfoUrl;
        private MessageDialogDefaultButton _defaultButton;
        private string _suppressionText;
        private bool _isSuppressionChecked;
        private string _expanderHeader;
        private IReadOnlyList<KeyValuePair<string, string>> _expanderItems;
        private bool _enableFormattedText;
        /// <summary>
        /// The expander width is clamped between these two bounds. _expandedDialogWidth keeps the
        /// lower bound until ExpanderItems is assigned.
        /// </summary>
        private const double _defaultExpandedDialogWidth = 650.0;
        private const double _maxExpandedDialogWidth = 900.0;
        private double _expandedDialogWidth = _defaultExpandedDialogWidth;

        /// <summary>
        /// Forwards with no custom button texts, so all four buttons get their default labels.
        /// </summary>
        public MessageDialogViewModel(string messageText, string caption, MessageDialogButton button, MessageDialogImage image, MessageDialogDefaultButton defaultButton = MessageDialogDefaultButton.Button1, string? moreInfoUrl = null) : this(messageText, caption, button, image, defaultButton, moreInfoUrl, null, null, null, null)
        {
        }

        /// <summary>
        /// An underscore in the default labels marks the WPF access key, so "_Yes" responds to
        /// Alt+Y. Fields are written directly, without change events. They must all be set before
        /// UpdateDefaultButtonProperties, which reads Button and DefaultButton.
        /// </summary>
        public MessageDialogViewModel(string messageText, string caption, MessageDialogButton button, MessageDialogImage image, MessageDialogDefaultButton defaultButton, string? moreInfoUrl, string? yesButtonText, string? noButtonText, string? cancelButtonText = null, string? okButtonText = null) : base(null)
        {
            _messageText = messageText;
            _caption = caption;
            _button = button;
            _image = image;
            _defaultButton = defaultButton;
            _moreInfoUrl = moreInfoUrl;
            // None stays the result if the window is closed without any button.
            _result = MessageDialogResult.None;
            
            YesButtonText = yesButtonText ?? "_Yes";
            NoButtonText = noButtonText ?? "_No";
            CancelButtonText = cancelButtonText ?? "_Cancel";
            OkButtonText = okButtonText ?? "_OK";
            
            InitializeCommands();
            UpdateDefaultButtonProperties();
        }

        public string MessageText
        {
            get => _messageText;
            set => SetProperty(ref _messageText, value);
        }

        public bool EnableFormattedText
        {
            get => _enableFormattedText;
            set => SetProperty(ref _enableFormattedText, value);
        }

        public new string Caption
        {
            get => _caption;
            set => SetProperty(ref _caption, value);
        }

        public MessageDialogButton Button
        {
            get => _button;
            set
            {
                // Dependent notifications are raised only when SetProperty reports a change. The
                // default flags are recomputed because a new button set can invalidate the
                // previous default.
                if (SetProperty(ref _button, value))
                {
                    RaisePropertyChanged(nameof(ShowOkButton));
                    RaisePropertyChanged(nameof(ShowCancelButton));
                    RaisePropertyChanged(nameof(ShowYesButton));
                    RaisePropertyChanged(nameof(ShowNoButton));
                    UpdateDefaultButtonProperties();
                }
            }
        }

        public MessageDialogDefaultButton DefaultButton
        {
            get => _defaultButton;
            set
            {
                if (SetProperty(ref _defaultButton, value))
                {
                    UpdateDefaultButtonProperties();
                }
            }
        }

        public MessageDialogResult Result
        {
            get => _result;
            set => SetProperty(ref _result, value);
        }

        public MessageDialogImage Image
        {
            get => _image;
            set
            {
                if (SetProperty(ref _image, value))
                {
                    // Raises every property derived from Image, so that the icon path, icon
                    // visibility, neutral icon and copy button update together.
                    RaisePropertyChanged(nameof(ImagePath));
                    RaisePropertyChanged(nameof(ShowImage));
                    RaisePropertyChanged(nameof(ShowNeutralInformationIcon));
                    RaisePropertyChanged(nameof(ShowCopyButton));
                }
            }
        }

        public string? MoreInfoUrl
        {
            get => _moreInfoUrl;
            set
            {
                if (SetProperty(ref _moreInfoUrl, value))
                {
                    RaisePropertyChanged(nameof(ShowMoreInfo));
                }
            }
        }

        /// <summary>
        /// A whitespace-only URL counts as no URL, so the link stays hidden.
        /// </summary>
        public bool ShowMoreInfo => !string.IsNullOrWhiteSpace(MoreInfoUrl);

        public string? SuppressionText
        {
            get => _suppressionText;
            set
            {
                if (SetProperty(ref _suppressionText, value))
                {
                    RaisePropertyChanged(nameof(ShowSuppressionCheckbox));
                }
            }
        }

        /// <summary>
        /// Whitespace-only text counts as absent, so the checkbox appears only for real text.
        /// </summary>
        public bool ShowSuppressionCheckbox => !string.IsNullOrWhiteSpace(SuppressionText);

        public string? ExpanderHeader
        {
            get => _expanderHeader;
            set
            {
                // Raises the expander and width properties. ShowExpander and both widths read only
                // ExpanderItems, so a header change alone does not alter their values.
                if (SetProperty(ref _expanderHeader, value))
                {
                    RaisePropertyChanged(nameof(ShowExpander));
                    RaisePropertyChanged(nameof(DialogMinWidth));
                    RaisePropertyChanged(nameof(DialogMaxWidth));
                }
            }
        }

        public IReadOnlyList<KeyValuePair<string, string>> ExpanderItems
        {
            get => _expanderItems;
            set
            {
                if (SetProperty(ref _expanderItems, value))
                {
                    // The width is recomputed before the notifications go out, so that bindings
                    // reading DialogMinWidth and DialogMaxWidth get the new value.
                    _expandedDialogWidth = ComputeExpandedDialogWidth();
                    RaisePropertyChanged(nameof(ShowExpander));
                    RaisePropertyChanged(nameof(DialogMinWidth));
                    RaisePropertyChanged(nameof(DialogMaxWidth));
                }
            }
        }

        public string ExpanderColumn1Header => "Permission";
        public string ExpanderColumn2Header => "Granted";

        /// <summary>
        /// Shown only for a non-null, non-empty list. The header alone does not show it.
        /// </summary>
        public bool ShowExpander => _expanderItems != null && _expanderItems.Count > 0;

        /// <summary>
        /// With the expander, min and max are both the computed width, which fixes the dialog
        /// width. Without it, the range is 350 to 650.
        /// </summary>
        public double DialogMinWidth => ShowExpander ? _expandedDialogWidth : 350.0;

        public double DialogMaxWidth => ShowExpander ? _expandedDialogWidth : _defaultExpandedDialogWidth;

        /// <summary>
        /// Measures each non-empty key at size 12 in the named typeface and keeps the widest. It
        /// adds a fixed overhead of 210 and clamps the sum to 650–900. For example, a widest key of
        /// 300 gives 510, raised to 650. A key of 600 gives 810, which is kept. A key of 800 gives
        /// 1010, capped at 900. The values in the second column are not measured.
        /// </summary>
        private double ComputeExpandedDialogWidth()
        {
            if (_expanderItems == null || _expanderItems.Count == 0)
            {
                return _defaultExpandedDialogWidth;
            }

            double maxPermissionWidth = 0;
            var typeface = new System.Windows.Media.Typeface("Segoe UI");

            foreach (var item in _expanderItems)
            {
                var key = item.Key ?? string.Empty;
                // Empty or null keys are skipped, so a list holding only such keys returns the 650
                // lower bound.
                if (key.Length == 0)
                {
                    continue;
                }

                var formatted = new System.Windows.Media.FormattedText(
                    key,
                    System.Globalization.CultureInfo.CurrentUICulture,
                    System.Windows.FlowDirection.LeftToRight,
                    typeface,
                    12.0,
                    System.Windows.Media.Brushes.Black);

                if (formatted.WidthIncludingTrailingWhitespace > maxPermissionWidth)
                {
                    maxPermissionWidth = formatted.WidthIncludingTrailingWhitespace;
                }
            }

            // The fixed overhead is 210 in total.
            const double overhead = 150 + 40 + 20;
            var requiredWidth = maxPermissionWidth + overhead;

            return Math.Max(_defaultExpandedDialogWidth,
                Math.Min(requiredWidth, _maxExpandedDialogWidth));
        }

        public bool IsSuppressionChecked
        {
            get => _isSuppressionChecked;
            set => SetProperty(ref _isSuppressionChecked, value);
        }

        // Custom button text properties
        public string? YesButtonText { get; set; }
        public string? NoButtonText { get; set; }
        public string? CancelButtonText { get; set; }
        public string? OkButtonText { get; set; }

        // Button visibility based on MessageDialogButton.
        public bool ShowOkButton => Button == MessageDialogButton.OK || Button == MessageDialogButton.OKCancel;
        public bool ShowCancelButton => Button == MessageDialogButton.OKCancel || Button == MessageDialogButton.YesNoCancel;
        public bool ShowYesButton => Button == MessageDialogButton.YesNo || Button == MessageDialogButton.YesNoCancel;
        public bool ShowNoButton => Button == MessageDialogButton.YesNo || Button == MessageDialogButton.YesNoCancel;

        // Default button properties
        public bool IsOkDefault { get; private set; }
        public bool IsCancelDefault { get; private set; }
        public bool IsYesDefault { get; private set; }
        public bool IsNoDefault { get; private set; }

        // Computed properties
        public string? ImagePath
        {
            get
            {
                // None, NeutralInformation and any unlisted value map to null, which makes
                // ShowImage false. NeutralInformation uses its own icon flag instead.
                return Image switch
                {
                    MessageDialogImage.Error => "pack://application:,,,/RallaTix-UI;component/UIResources/error.png",
                    MessageDialogImage.Question => "pack://application:,,,/RallaTix-UI;component/UIResources/EmptyOrUnkown_Catalog_Expiration.png",
                    MessageDialogImage.Warning => "pack://application:,,,/RallaTix-UI;component/UIResources/Yellow_Warning.png",
                    MessageDialogImage.Information => "pack://application:,,,/RallaTix-UI;component/UIResources/Green_Check.png",
                    MessageDialogImage.NeutralInformation => null,
                    _ => null
                };
            }
        }

        /// <summary>
        /// Requires both a non-None image and a resolved path.
        /// </summary>
        public bool ShowImage => Image != MessageDialogImage.None && ImagePath != null;

        public string? ImageDescription
        {
            get
            {
                // NeutralInformation and None give no description, in line with their missing
                // image path.
                return Image switch
                {
                    MessageDialogImage.Error => "Error",
                    MessageDialogImage.Question => "Question",
                    MessageDialogImage.Warning => "Warning",
                    MessageDialogImage.Information => "Information",
                    _ => null
                };
            }
        }

        // Computed properties for NeutralInformation icon and Copy button
        public bool ShowNeutralInformationIcon => Image == MessageDialogImage.NeutralInformation;
        /// <summary>
        /// The copy button appears only for Error images.
        /// </summary>
        public bool ShowCopyButton => Image == MessageDialogImage.Error;

        // Commands
        public ICommand OkCommand { get; private set; }
        public ICommand CancelCommand { get; private set; }
        public ICommand YesCommand { get; private set; }
        public ICommand NoCommand { get; private set; }
        public ICommand CopyToClipboardCommand { get; private set; }

        private void InitializeCommands()
        {
            OkCommand = new DelegateCommand(OnOk);
            CancelCommand = new DelegateCommand(OnCancel);
            YesCommand = new DelegateCommand(OnYes);
            NoCommand = new DelegateCommand(OnNo);
            CopyToClipboardCommand = new DelegateCommand(OnCopyToClipboard);
        }

        /// <summary>
        /// OK and Yes close with DialogResult true, and Cancel and No close with false. Result
        /// tells the pairs apart. Closing the window any other way leaves Result at None.
        /// </summary>
        private void OnOk()
        {
            Result = MessageDialogResult.OK;
            DialogResult = true;
        }

        private void OnCancel()
        {
            Result = MessageDialogResult.Cancel;
            DialogResult = false;
        }

        private void OnYes()
        {
            Result = MessageDialogResult.Yes;
            DialogResult = true;
        }

        private void OnNo()
        {
            Result = MessageDialogResult.No;
            DialogResult = false;
        }

        /// <summary>
        /// Copies MessageText. Any exception, for example from null text or a clipboard held by
        /// another process, is swallowed so that the dialog stays usable.
        /// </summary>
        private void OnCopyToClipboard()
        {
            try
            {
                System.Windows.Clipboard.SetText(MessageText);
            }
            catch
            {
                // Handle clipboard operation failure silently
            }
        }

        /// <summary>
        /// Clears all four flags, then sets at most one. For OK the default is always OK, whatever
        /// DefaultButton says. For OKCancel and YesNo, Button3 falls back to the first button. For
        /// YesNoCancel, Button3 makes Cancel the default. Any other Button value leaves no default.
        /// </summary>
        private void UpdateDefaultButtonProperties()
        {
            // Reset all defaults
            IsOkDefault = false;
            IsCancelDefault = false;
            IsYesDefault = false;
            IsNoDefault = false;

            // Set defaults based on button configuration and DefaultButton enum
            switch (Button)
            {
                case MessageDialogButton.OK:
                    IsOkDefault = true;
                    break;

                case MessageDialogButton.OKCancel:
                    if (DefaultButton == MessageDialogDefaultButton.Button1)
                        IsOkDefault = true;
                    else if (DefaultButton == MessageDialogDefaultButton.Button2)
                        IsCancelDefault = true;
                    else
                        IsOkDefault = true;
                    break;

                case MessageDialogButton.YesNo:
                    if (DefaultButton == MessageDialogDefaultButton.Button1)
                        IsYesDefault = true;
                    else if (DefaultButton == MessageDialogDefaultButton.Button2)
                        IsNoDefault = true;
                    else
                        IsYesDefault = true;
                    break;

                case MessageDialogButton.YesNoCancel:
                    if (DefaultButton == MessageDialogDefaultButton.Button1)
                        IsYesDefault = true;
                    else if (DefaultButton == MessageDialogDefaultButton.Button2)
                        IsNoDefault = true;
                    else if (DefaultButton == MessageDialogDefaultButton.Button3)
                        IsCancelDefault = true;
                    else
                        IsYesDefault = true;
                    break;
            }

            // All four flags are raised unconditionally because their setters do not notify.
            RaisePropertyChanged(nameof(IsOkDefault));
            RaisePropertyChanged(nameof(IsCancelDefault));
            RaisePropertyChanged(nameof(IsYesDefault));
            RaisePropertyChanged(nameof(IsNoDefault));
        }
    }

    /// <summary>
    /// ViewModel for the new publisher UI welcome dialog (presented at first startup after the UI refresh).
    /// </summary>
    public class WelcomeDialogViewModel : ViewModelBase
    {
        private readonly string _releaseNotesUrl;

        /// <summary>
        /// A null or whitespace call-to-action falls back to the built-in text. The open command
        /// can execute only while the release-notes URL is non-blank.
        /// </summary>
        public WelcomeDialogViewModel(string versionText, string releaseNotesUrl, string callToActionText = null) : base(null)
        {
            VersionText = versionText;
            _releaseNotesUrl = releaseNotesUrl;
            CallToActionText = string.IsNullOrWhiteSpace(callToActionText)
                ? "See Ooverview of Changes"
                : callToActionText;

            OpenReleaseNotesCommand = new DelegateCommand(OnOpenReleaseNotes,
                () => !string.IsNullOrWhiteSpace(_releaseNotesUrl));
            CloseCommand = new DelegateCommand(OnClose);
        }

        public string Title => "Welcome to the New Publisher UI";

        public string Subtitle => "We've refreshed Publisher with a new look and feel.";

        /// <summary>Application version string; shown as a "you're now running version X." line. Empty if unknown.</summary>
        public string VersionText { get; }

        /// <summary>
        /// Whitespace-only version text hides the version line, and VersionLine is then null.
        /// </summary>
        public bool ShowVersion => !string.IsNullOrWhiteSpace(VersionText);

        /// <summary>Sentence shown above the changes overview; empty when the version is unknown.</summary>
        public string VersionLine => ShowVersion ? "You're now running version " + VersionText + "." : null;

        /// <summary>Text shown next to the external link icon; points to the changes overview.</summary>
        public string CallToActionText { get; }

        public ICommand OpenReleaseNotesCommand { get; }

        public ICommand CloseCommand { get; }

        /// <summary>
        /// Checks the URL again because Execute can be called without CanExecute being consulted.
        /// The URL goes to Process.Start, and any launch failure is swallowed so that Close still
        /// works.
        /// </summary>
        private void OnOpenReleaseNotes()
        {
            if (string.IsNullOrWhiteSpace(_releaseNotesUrl))
            {
                return;
            }

            try
            {
                System.Diagnostics.Process.Start(_releaseNotesUrl);
            }
            catch
            {
                // Ignore navigation failures; the dialog can still be closed.
            }
        }

        private void OnClose()
        {
            // Closing through the command always reports true.
            DialogResult = true;
        }
    }
}
