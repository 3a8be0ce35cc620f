/*
 * Backs a feedback window where the user picks a type (Like, Dislike or Suggestion), writes text,
 * optionally gives an email for contact, attaches screenshots and chooses whether to send logs.
 * SubmitFeedbackAsync then builds a FeedbackPayload and hands it to IFeedbackService. Screenshots
 * come from rendering the application's visible BaseWindow instances, or the primary screen when
 * none qualify, or from image files. Each one is a ScreenshotItem whose bitmap this view model
 * disposes when it is removed or when the view model is disposed. Property setters re-run email
 * and screenshot validation and re-query SubmitCommand, so InitializeCommands must run before
 * those setters are used. The window is closed through CloseRequested, raised on cancel or 1.5
 * seconds after a successful submit.
 */
using Microsoft.Win32;
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using IxnoVik;
using static PelbeFen.Enums;
using CalteVan.Services;
using CalteVan.UIResources;
using System;
using System.Collections.ObjectModel;
using System.ComponentModel.DataAnnotations;
using System.Drawing;
using System.Drawing.Imaging;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Interop;
using System.Windows.Media.Imaging;
using System.Windows.Input;
using TordeNia.Licensing;
using System.Collections.Generic;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// View model for the feedback window
    /// </summary>
    public class FeedbackViewModel : ViewModelBase
    {
        #region Private Fields

        /// <summary>
        /// Required; the constructor throws ArgumentNullException without it. The three services
        /// below may be null, and each method that uses them falls back or skips its work.
        /// </summary>
        private readonly IFeedbackService _feedbackService;
        private readonly ICoreSettingsService _coreSettingsService;
        private readonly ILicenseService _licenseService;
        private readonly IValidationService _validationService;
        /// <summary>
        /// Drives the header text and the three Is*Feedback radio properties; any string other than
        /// Like or Dislike gets the suggestion header.
        /// </summary>
        private string _feedbackType;
        private string _headerEmoji;
        private string _headerText;
        private string _feedbackText;
        private string _emailAddress;
        /// <summary>
        /// Null or whitespace means valid; HasEmailValidationError and CanSubmit read it.
        /// </summary>
        private string _emailValidationError;
        private string _screenshotValidationError;
        private bool _canContact;
        private bool _includeScreenshot;
        private bool _includeLogs;
        private bool _isSubmitted;
        private string _statusMessage;
        /// <summary>
        /// Owns the ScreenshotItem objects in it: RemoveScreenshot, RemoveAllScreenshots and
        /// Dispose dispose each item before dropping it.
        /// </summary>
        private ObservableCollection<ScreenshotItem> _screenshots;
        private ScreenshotItem _selectedScreenshot;
        /// <summary>
        /// Starts false and stays false unless an enabled ModernFeedback flag is found.
        /// </summary>
        private bool _isModernFeedbackEnabled;

        #endregion

        #region Constructors

        /// <summary>
        /// Occurs when the window should be closed
        /// </summary>
        public event EventHandler CloseRequested;
        /// <summary>
        /// Initializes a new instance of the <see cref="FeedbackViewModel"/> class
        /// </summary>
        /// <param name="feedbackService">Service for submitting feedback</param>
        /// <param name="feedbackType">Type of feedback: "Like", "Dislike", or "Suggestion"</param>
        /// <param name="coreSettingsService">Service for retrieving core settings</param>
        /// <param name="licenseService">Service for retrieving license information</param>
        /// <param name="validationService">Service for email validation</param>
        /// <param name="loggerFactory">Logger factory</param>
        public FeedbackViewModel(
            IFeedbackService feedbackService,
            string feedbackType = "Suggestion",
            ICoreSettingsService coreSettingsService = null,
            ILicenseService licenseService = null,
            IValidationService validationService = null,
            ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _feedbackService = feedbackService ?? throw new ArgumentNullException(nameof(feedbackService));
            _coreSettingsService = coreSettingsService;
            _licenseService = licenseService;
            _validationService = validationService;
            _screenshots = new ObservableCollection<ScreenshotItem>();

            // Initialize feedback type and header
            FeedbackType = feedbackType ?? "Suggestion";
            InitializeHeader();
            // Must run before anything touches FeedbackText, EmailAddress, CanContact,
            // IncludeScreenshot or IsSubmitted. Those setters cast SubmitCommand to
            // DelegateCommand and call it, which throws NullReferenceException while it is still
            // null.
            InitializeCommands();
            // Not awaited: the constructor returns before the flags arrive, and
            // IsModernFeedbackEnabled updates later. Failures are logged inside the method, not
            // thrown here.
            LoadFeatureFlagsAsync();
        }
        #endregion

        #region Commands

        /// <summary>
        /// Command to submit the feedback
        /// </summary>
        public ICommand SubmitCommand { get;private set; }

        /// <summary>
        /// Command to cancel and close the window
        /// </summary>
        public ICommand CancelCommand { get; private set; }

        /// <summary>
        /// Command to open a URL in the default browser
        /// </summary>
        public ICommand OpenUrlCommand { get; private set; }
        /// <summary>
        /// Command to capture a screenshot of the screen
        /// </summary>
        public ICommand CaptureScreenshotCommand { get; private set; }

        /// <summary>
        /// Command to browse for and load a screenshot from a file
        /// </summary>
        public ICommand BrowseScreenshotCommand { get; private set; }

        /// <summary>
        /// Command to remove all screenshots
        /// </summary>
        public ICommand RemoveScreenshotCommand { get; private set; }

        /// <summary>
        /// Command to remove a specific screenshot
        /// </summary>
        public ICommand RemoveSelectedScreenshotCommand { get; private set; }

        /// <summary>
        /// Command to preview a specific screenshot
        /// </summary>
        public ICommand PreviewScreenshotCommand { get; private set; }



        /// <summary>
        /// Initializes all view model commands
        /// </summary>
        private void InitializeCommands()
        {
            // CanSubmit is re-read only when RaiseCanExecuteChanged is called, which is why every
            // setter that affects it calls that. Exceptions from the submit are handled inside
            // SubmitFeedbackAsync.
            SubmitCommand = new DelegateCommand(async () => await SubmitFeedbackAsync(), CanSubmit);
            CancelCommand = new DelegateCommand(OnCancel);
            OpenUrlCommand = new DelegateCommand<string>(url =>
            {
                // Blank or null URLs are ignored and never reach Process.Start.
                if (!string.IsNullOrWhiteSpace(url))
                {
                    System.Diagnostics.Process.Start(url);
                }
            });
            CaptureScreenshotCommand = new DelegateCommand(CaptureScreen);
            BrowseScreenshotCommand = new DelegateCommand(BrowseScreenshot);
            RemoveScreenshotCommand = new DelegateCommand(RemoveAllScreenshots);
            // The CanExecute predicate disables these two commands when the bound item is null.
            RemoveSelectedScreenshotCommand = new DelegateCommand<ScreenshotItem>(RemoveScreenshot, item => item != null);
            PreviewScreenshotCommand = new DelegateCommand<ScreenshotItem>(PreviewScreenshot, item => item != null);
        }

        /// <summary>
        /// Determines whether the submit command can execute
        /// </summary>
        private bool CanSubmit()
        {
            // All five conditions must hold: not busy, non-blank text, not yet submitted, and no
            // email or screenshot error. With CanContact off the email error is always cleared, so
            // an empty address does not block submitting.
            return !IsLoading &&
                   !string.IsNullOrWhiteSpace(FeedbackText) &&
                   !IsSubmitted &&
                   !HasEmailValidationError &&
                   !HasScreenshotValidationError;
        }
    #endregion

        #region Properties

        /// <summary>
        /// Gets or sets the feedback type (Like, Dislike, Suggestion)
        /// </summary>
        public string FeedbackType
        {
            get => _feedbackType;
            set
            {
                // Runs only on an actual change. The header and all three radio flags are
                // refreshed together so the bound radio buttons stay consistent with one another.
                if (SetProperty(ref _feedbackType, value))
                {
                    InitializeHeader();
                    // Notify radio button bindings
                    RaisePropertyChanged(nameof(IsLikeFeedback));
                    RaisePropertyChanged(nameof(IsDislikeFeedback));
                    RaisePropertyChanged(nameof(IsSuggestionFeedback));
                }
            }
        }

        /// <summary>
        /// Gets or sets whether this is a like feedback
        /// </summary>
        public bool IsLikeFeedback
        {
            get => FeedbackType == "Like";
            // Setting false is ignored, so a radio button being unchecked as another is checked
            // never clears the type; only the newly checked one writes it.
            set { if (value) FeedbackType = "Like"; }
        }

        /// <summary>
        /// Gets or sets whether this is a dislike feedback
        /// </summary>
        public bool IsDislikeFeedback
        {
            get => FeedbackType == "Dislike";
            set { if (value) FeedbackType = "Dislike"; }
        }

        /// <summary>
        /// Gets or sets whether this is a suggestion feedback
        /// </summary>
        public bool IsSuggestionFeedback
        {
            get => FeedbackType == "Suggestion";
            set { if (value) FeedbackType = "Suggestion"; }
        }
        /// <summary>
        /// Gets or sets the emoji shown in the header
        /// </summary>
        public string HeaderEmoji
        {
            get => _headerEmoji;
            set => SetProperty(ref _headerEmoji, value);
        }

        /// <summary>
        /// Gets or sets the header text shown above the feedback textbox
        /// </summary>
        public string HeaderText
        {
            get => _headerText;
            set => SetProperty(ref _headerText, value);
        }

        /// <summary>
        /// Gets or sets the feedback message text
        /// </summary>
        public string FeedbackText
        {
            get => _feedbackText;
            set
            {
                // Blank text disables submit, so every change re-queries the command.
                if (SetProperty(ref _feedbackText, value))
                {
                    ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
                }
            }
        }

    /// <summary>
    /// Gets or sets the user's email address (optional)
    /// </summary>
    public string EmailAddress
    {
        get => _emailAddress;
        set
        {
            if (SetProperty(ref _emailAddress, value))
            {
                // Validation runs before the re-query so CanSubmit sees the new error state.
                ValidateEmailAddress();
                ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
            }
        }
    }

    /// <summary>
    /// Gets the email validation error message
    /// </summary>
    public string EmailValidationError
    {
        get => _emailValidationError;
        private set
        {
            if (SetProperty(ref _emailValidationError, value))
            {
                // The computed flag has no field of its own, so its change is announced here
                // whenever the message changes.
                RaisePropertyChanged(nameof(HasEmailValidationError));
            }
        }
    }

    /// <summary>
    /// Gets whether there's an email validation error
    /// </summary>
    public bool HasEmailValidationError => !string.IsNullOrWhiteSpace(EmailValidationError);

    /// <summary>
    /// Gets the screenshot validation error message
    /// </summary>
    public string ScreenshotValidationError
    {
        get => _screenshotValidationError;
        private set
        {
            if (SetProperty(ref _screenshotValidationError, value))
            {
                RaisePropertyChanged(nameof(HasScreenshotValidationError));
            }
        }
    }

    /// <summary>
    /// Gets whether there's a screenshot validation error
    /// </summary>
    public bool HasScreenshotValidationError => !string.IsNullOrWhiteSpace(ScreenshotValidationError);

        /// <summary>
        /// Gets or sets whether the user agrees to be contacted
        /// </summary>
        public bool CanContact
        {
            get => _canContact;
            set
            {
                if (SetProperty(ref _canContact, value))
                {
                    // Turning contact on makes an email required, so the current address is
                    // re-validated; turning it off clears any email error.
                    RaisePropertyChanged(nameof(IsEmailEnabled));
                    ValidateEmailAddress();
                    ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Gets whether the email field is enabled
        /// </summary>
        public bool IsEmailEnabled => CanContact;

        /// <summary>
        /// Gets or sets whether to include a screenshot
        /// </summary>
        public bool IncludeScreenshot
        {
            get => _includeScreenshot;
            set
            {
                // Clear screenshots if unchecking
                if (SetProperty(ref _includeScreenshot, value) && !value && HasScreenshot)
                {
                    // Reached only when the value actually changed to false while screenshots
                    // exist; unchecking discards and disposes all of them.
                    RemoveAllScreenshots();
                }
                // Runs on every set, even with an unchanged value, so checking the box with no
                // screenshots shows the validation error at once and blocks submit.
                ValidateScreenshot();
                ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
            }
        }

        /// <summary>
        /// Gets or sets whether to include logs
        /// </summary>
        public bool IncludeLogs
        {
            get => _includeLogs;
            set => SetProperty(ref _includeLogs, value);
        }

        /// <summary>
        /// Gets whether feedback has been submitted
        /// </summary>
        public bool IsSubmitted
        {
            get => _isSubmitted;
            private set
            {
                // After a successful submit this disables SubmitCommand for the rest of this
                // instance's life.
                if (SetProperty(ref _isSubmitted, value))
                {
                    ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
                }
            }
        }

        /// <summary>
        /// Gets or sets the status message shown to the user
        /// </summary>
        public string StatusMessage
        {
            get => _statusMessage;
            set => SetProperty(ref _statusMessage, value);
        }
        #region Screenshot Properties

        /// <summary>
        /// Gets the collection of screenshots taken
        /// </summary>
        public ObservableCollection<ScreenshotItem> Screenshots
        {
            get => _screenshots;
            private set => SetProperty(ref _screenshots, value);
        }

        /// <summary>
        /// Gets or sets the currently selected screenshot
        /// </summary>
        public ScreenshotItem SelectedScreenshot
        {
            get => _selectedScreenshot;
            set => SetProperty(ref _selectedScreenshot, value);
        }

        /// <summary>
        /// Gets whether a screenshot is available
        /// </summary>
        public bool HasScreenshot => _screenshots != null && _screenshots.Any();

        /// <summary>
        /// Gets the number of screenshots
        /// </summary>
        public int ScreenshotCount => _screenshots?.Count ?? 0;


        /// <summary>
        /// Gets whether the modern feedback API is enabled (determines logo availability)
        /// </summary>
        public bool IsModernFeedbackEnabled
        {
            get => _isModernFeedbackEnabled;
            private set => SetProperty(ref _isModernFeedbackEnabled, value);
        }

        /// <summary>
        /// Loads feature flags asynchronously to determine if modern feedback is enabled
        /// </summary>
        private async void LoadFeatureFlagsAsync()
        {
            try
            {
                // Without a license service the flag stays false.
                if (_licenseService == null) return;

                // After ConfigureAwait(false) the rest may run on a pool thread, which is why the
                // property is set through InvokeOnUIThread.
                var featureFlags = await _licenseService.GetFeatureFlags().ConfigureAwait(false);
                // The name match ignores case; a null flag list or a missing flag leaves the
                // feature off.
                var modernFeedback = featureFlags?.FirstOrDefault(f => 
                    string.Equals(f.Name, "ModernFeedback", StringComparison.OrdinalIgnoreCase));

                InvokeOnUIThread(() =>
                {
                    IsModernFeedbackEnabled = modernFeedback?.IsEnabled ?? false;
                });
            }
            catch (Exception ex)
            {
                // Nothing awaits this async void method, so every exception has to be caught and
                // logged here.
                _uiLogger?.LogException("while loading feature flags for feedback", ex);
            }
        }
        #endregion


        #endregion

        #region Private Methods

        /// <summary>
        /// Initializes the header text based on feedback type
        /// </summary>
        private void InitializeHeader()
        {
            // Like and Dislike have their own text; Suggestion and every other value, including
            // null, share the default branch.
            switch (FeedbackType)
            {
                case "Like":
                    HeaderText = "Tell us what you liked";
                    break;
                case "Dislike":
                    HeaderText = "Tell us what can be improved";
                    break;
                case "Suggestion":
                default:
                    HeaderText = "Share a suggestion or idea";
                    break;
            }
        }

        /// <summary>
        /// Validates the email address using IValidationService
        /// </summary>
        private void ValidateEmailAddress()
        {
            // Cleared first so each run starts from valid and only the checks below can set an
            // error.
            EmailValidationError = null;

            if (!CanContact)
            {
                // Email not required if user doesn't agree to contact
                return;
            }

            // Two paths. Without IValidationService, a blank address is a required-field error and
            // anything else is checked by EmailAddressAttribute. With the service, its returned
            // string becomes the error, and null means valid.
            if (_validationService == null)
            {
                // Fallback to basic validation if service not available
                if (string.IsNullOrWhiteSpace(EmailAddress))
                {
                    EmailValidationError = "Email address is required when contact permission is enabled";
                    return;
                }

                var emailAttribute = new EmailAddressAttribute();
                // The trimmed value is checked, so surrounding spaces do not fail validation; the
                // untrimmed address is what the message shows and what is later sent.
                if (!emailAttribute.IsValid(EmailAddress?.Trim()))
                {
                    EmailValidationError = $"Invalid email address: {EmailAddress}";
                }
                return;
            }

            // Use IValidationService for validation
            var error = _validationService.ValidateRequiredEmailAddresses(EmailAddress, "Email address", false);
            // A null result leaves the error cleared from the start of the method.
            if (error != null)
            {
                EmailValidationError = error;
            }
        }


        /// <summary>
        /// Validates the screenshot requirement
        /// </summary>
        private void ValidateScreenshot()
        {
            // There is an error only when the box is checked but the collection is empty; when
            // unchecked, or with at least one screenshot, the error is cleared.
            if (IncludeScreenshot && !HasScreenshot)
            {
                ScreenshotValidationError = "Please capture or browse for a screenshot, or uncheck 'Include screenshot'";
                return;
            }

            ScreenshotValidationError = null;
        }

        /// <summary>
        /// Determines the actual name of the window for screenshot capture.
        /// For MainSettingsWindow, uses the currently selected tab header name.
        /// For other windows, uses the window title.
        /// </summary>
        private string GetWindowDisplayName(Window window)
        {
            // A null window yields the generic name. Only a window whose runtime type name is
            // exactly MainSettingsWindow gets the tab lookup below. Every other window, or a
            // failed lookup, falls back to Title, and a null Title again gives "Window".
            if (window == null) return "Window";

            // Check if this is MainSettingsWindow
            if (window.GetType().Name == "MainSettingsWindow")
            {
                try
                {
                    // Find the MainTabControl by name
                    var tabControl = window.FindName("MainTabControl") as System.Windows.Controls.TabControl;
                    // The selected tab names the screenshot: the first non-blank TextBlock in a
                    // StackPanel header, trimmed, or a string header as is. Any other header kind
                    // falls through to the title.
                    if (tabControl?.SelectedItem is System.Windows.Controls.TabItem selectedTab)
                    {
                        // Check if header is a StackPanel (with icon + text)
                        if (selectedTab.Header is System.Windows.Controls.StackPanel headerPanel)
                        {
                            // Extract text from child TextBlock elements
                            foreach (var child in headerPanel.Children)
                            {
                                if (child is System.Windows.Controls.TextBlock textBlock && 
                                    !string.IsNullOrWhiteSpace(textBlock.Text))
                                {
                                    return textBlock.Text.Trim();
                                }
                            }
                        }
                        // If header is a string, use it directly
                        else if (selectedTab.Header is string headerString)
                        {
                            return headerString;
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A failure here is logged, and the title is used instead.
                    _uiLogger?.LogException("while extracting MainSettingsWindow tab name for screenshot", ex);
                }
            }

            // Default to window title
            return window.Title ?? "Window";
        }

        /// <summary>
        /// Generates a unique name for a screenshot, appending (2), (3), etc. for duplicates
        /// </summary>
        private string GetUniqueScreenshotName(string baseName)
        {
            // Names compare without regard to case. Example: with "Settings" and "Settings (2)"
            // present, the loop tries "Settings (2)", finds it taken, and returns "Settings (3)".
            if (!Screenshots.Any(s => string.Equals(s.Name, baseName, StringComparison.OrdinalIgnoreCase)))
            {
                return baseName;
            }

            // Suffixes start at 2, so the first copy keeps the bare name.
            int counter = 2;
            string newName;
            do
            {
                newName = $"{baseName} ({counter})";
                counter++;
            } while (Screenshots.Any(s => string.Equals(s.Name, newName, StringComparison.OrdinalIgnoreCase)));

            return newName;
        }
        /// <summary>
        /// Captures a screenshot of all visible RallaTix windows
        /// </summary>
        private void CaptureScreen()
        {
            try
            {
                // The feedback window is found by its DataContext being this view model, so it can
                // be left out of the capture; without an Application it is null and nothing is
                // excluded.
                var feedbackWindow = System.Windows.Application.Current?.Windows
                    .OfType<Window>()
                    .FirstOrDefault(w => w.DataContext == this);

                // Windows are deduplicated by native handle; a window whose handle is still zero
                // is skipped.
                var addedHandles = new HashSet<IntPtr>();
                var windowsToCapture = new List<Window>();

                if (System.Windows.Application.Current != null)
                {
                    // Only visible BaseWindow instances are considered.
                    foreach (var window in System.Windows.Application.Current.Windows.OfType<BaseWindow>())
                    {
                        if (window.IsVisible && window != feedbackWindow)
                        {
                            var hwnd = new WindowInteropHelper(window).Handle;
                            if (hwnd != IntPtr.Zero && addedHandles.Add(hwnd))
                            {
                                windowsToCapture.Add(window);
                            }
                        }
                    }
                }

                if (windowsToCapture.Any())
                {
                    // Ordered left to right, then top to bottom, so screenshot order follows
                    // screen position.
                    foreach (var window in windowsToCapture.OrderBy(w => w.Left).ThenBy(w => w.Top))
                    {
                        // Each window is rendered on its own; a failure is logged and the other
                        // windows are still added.
                        try
                        {
                            var bitmap = RenderWindowToBitmap(window);
                            if (bitmap != null)
                            {
                                var windowName = GetWindowDisplayName(window);
                                var screenshot = new ScreenshotItem
                                {
                                    Bitmap = bitmap,
                                    Name = GetUniqueScreenshotName(windowName)
                                };
                                // The preview is built before the item joins the collection, so
                                // anything bound to Screenshots first sees the item with its
                                // preview already set.
                                UpdateScreenshotPreview(screenshot);
                                Screenshots.Add(screenshot);
                            }
                        }
                        catch (Exception ex)
                        {
                            _uiLogger?.LogException($"while rendering window '{window.Title}' for feedback", ex);
                        }
                    }
                }
                else
                {
                    // With no other visible BaseWindow, the whole primary screen is captured
                    // instead.
                    var fullBitmap = CaptureFullScreen();
                    var fullScreenshot = new ScreenshotItem
                    {
                        Bitmap = fullBitmap,
                        Name = GetUniqueScreenshotName("Full Screen")
                    };
                    UpdateScreenshotPreview(fullScreenshot);
                    Screenshots.Add(fullScreenshot);
                }


                // Checking IncludeScreenshot also runs ValidateScreenshot, clearing the
                // missing-screenshot error. HasScreenshot and ScreenshotCount are computed, so
                // their changes are raised by hand after the collection changes.
                if (HasScreenshot)
                {
                    IncludeScreenshot = true;
                    RaisePropertyChanged(nameof(HasScreenshot));
                    RaisePropertyChanged(nameof(ScreenshotCount));
                    ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while capturing screenshot for feedback", ex);
                // If the flag was true and screenshots exist, setting it false removes and
                // disposes all of them, including any added earlier in this call.
                IncludeScreenshot = false;
            }
        }

        /// <summary>
        /// Renders a window to a System.Drawing.Bitmap using actual DPI for crisp high-resolution screenshots
        /// </summary>
        private Bitmap RenderWindowToBitmap(Window window)
        {
            // Logical (device-independent) size, truncated to whole units; a window with zero
            // width or height is not rendered.
            int width = (int)window.ActualWidth;
            int height = (int)window.ActualHeight;

            if (width <= 0 || height <= 0)
                return null;

            // Get the actual DPI scale factors - critical for high-DPI monitors
            double dpiScaleX = 1.0;
            double dpiScaleY = 1.0;
            
            // TransformToDevice maps logical units to physical pixels: M11 is the horizontal scale
            // and M22 the vertical one. Without a presentation source both stay 1.
            var source = System.Windows.PresentationSource.FromVisual(window);
            if (source?.CompositionTarget != null)
            {
                dpiScaleX = source.CompositionTarget.TransformToDevice.M11;
                dpiScaleY = source.CompositionTarget.TransformToDevice.M22;
            }

            // Scale dimensions by DPI factor for actual screen resolution
            int scaledWidth = (int)(width * dpiScaleX);
            // Example: an 800 by 600 window at 150% scaling has M11 = M22 = 1.5. That gives a 1200
            // by 900 bitmap rendered at 144 DPI, matching the pixels on screen.
            int scaledHeight = (int)(height * dpiScaleY);

            // Create high-resolution bitmap at actual screen pixel dimensions
            var renderTarget = new System.Windows.Media.Imaging.RenderTargetBitmap(
                scaledWidth, scaledHeight, 96 * dpiScaleX, 96 * dpiScaleY, System.Windows.Media.PixelFormats.Pbgra32);

            renderTarget.Render(window);

            // Convert to System.Drawing.Bitmap
            using (var stream = new MemoryStream())
            {
                // Round-trips through PNG to turn the WPF bitmap into a System.Drawing.Bitmap, the
                // type ScreenshotItem.Bitmap is given and the GDI+ encoders below save.
                var encoder = new System.Windows.Media.Imaging.PngBitmapEncoder();
                encoder.Frames.Add(System.Windows.Media.Imaging.BitmapFrame.Create(renderTarget));
                encoder.Save(stream);
                // Rewinds so the Bitmap constructor reads the PNG data from its start.
                stream.Position = 0;
                var bitmap = new Bitmap(stream);
                
                // Store a standard 96 DPI resolution in the metadata
                bitmap.SetResolution(96f, 96f);
                
                return bitmap;
            }
        }
        /// <summary>
        /// Captures the entire screen as a bitmap
        /// </summary>
        private Bitmap CaptureFullScreen()
        {
            // Only the primary monitor is captured, at its full pixel bounds as reported by
            // Windows Forms.
            var bounds = System.Windows.Forms.Screen.PrimaryScreen.Bounds;
            var bitmap = new Bitmap(bounds.Width, bounds.Height, PixelFormat.Format32bppArgb);

            using (var graphics = Graphics.FromImage(bitmap))
            {
                // Copies screen pixels starting at the bounds' screen origin into the bitmap's
                // top-left corner.
                graphics.CopyFromScreen(bounds.X, bounds.Y, 0, 0, bounds.Size, CopyPixelOperation.SourceCopy);
            }

            return bitmap;
        }

        /// <summary>
        /// Opens a file dialog to browse for a screenshot
        /// </summary>
        private void BrowseScreenshot()
        {
            try
            {
                // Several files can be chosen at once. The filter offers common image types, but
                // "All files" lets anything through; each file that fails to load is logged and
                // skipped on its own.
                var openFileDialog = new OpenFileDialog
                {
                    Title = "Select Screenshot",
                    Filter = "Image files (*.png;*.jpg;*.jpeg;*.bmp)|*.png;*.jpg;*.jpeg;*.bmp|All files (*.*)|*.*",
                    Multiselect = true
                };

                // Cancelling or closing the dialog returns without changes.
                if (openFileDialog.ShowDialog() != true) return;

                foreach (var fileName in openFileDialog.FileNames)
                {
                    try
                    {
                        var shortFileName = Path.GetFileName(fileName);
                        // Duplicates are found by file name including the extension, ignoring
                        // case, against both captured and browsed screenshots.
                        var existingScreenshot = Screenshots.FirstOrDefault(s => string.Equals(s.Name, shortFileName, StringComparison.OrdinalIgnoreCase));
                        if (existingScreenshot != null)
                        {
                            var result = MessageDialogService?.ShowWarning(
                                $"A screenshot named '{shortFileName}' has already been added. Do you want to replace it with the newly selected file?",
                                "Duplicate Screenshot",
                                MessageDialogButton.YesNo);

                            // Any answer but Yes skips the file, including a null result when
                            // MessageDialogService is not set.
                            if (result != MessageDialogResult.Yes)
                                continue; // Skip this file if the user chooses not to replace it

                            // The old item is disposed and removed before the new one is added
                            // under the same name.
                            RemoveScreenshot(existingScreenshot);
                        }

                        var bitmap = new Bitmap(fileName);
                        // Browsed files keep their file name, extension included; captured ones
                        // use window names made unique instead.
                        var newScreenshot = new ScreenshotItem { Bitmap = bitmap, Name = shortFileName };
                        UpdateScreenshotPreview(newScreenshot);
                        Screenshots.Add(newScreenshot);
                    }
                    catch (Exception ex)
                    {
                        _uiLogger?.LogException($"while loading screenshot from file '{fileName}' for feedback", ex);
                    }
                }

                // Same follow-up as after a capture; when nothing was added and none existed,
                // IncludeScreenshot is left as it was.
                if (HasScreenshot)
                {
                    IncludeScreenshot = true;
                    RaisePropertyChanged(nameof(HasScreenshot));
                    RaisePropertyChanged(nameof(ScreenshotCount));
                    ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while browsing for screenshots for feedback", ex);
            }
        }

        /// <summary>
        /// Updates the preview image for the specified screenshot
        /// </summary>
        private void UpdateScreenshotPreview(ScreenshotItem screenshot)
        {
            // Items without a bitmap keep whatever preview they have.
            if (screenshot?.Bitmap == null)
                return;
            using (var stream = new MemoryStream())
            {
                // Encoded as PNG so the preview is lossless and decoded separately from the
                // bitmap.
                screenshot.Bitmap.Save(stream, ImageFormat.Png);
                stream.Position = 0;

                var bitmapImage = new BitmapImage();
                bitmapImage.BeginInit();
                bitmapImage.StreamSource = stream;
                // OnLoad decodes the whole image during EndInit, so the stream can be disposed
                // when the using block ends.
                bitmapImage.CacheOption = BitmapCacheOption.OnLoad;
                bitmapImage.EndInit();
                // Freezing makes the image read-only and usable from any thread.
                bitmapImage.Freeze();

                screenshot.Preview = bitmapImage;
            }
        }

        /// <summary>
        /// Removes a specific screenshot from the collection
        /// </summary>
        private void RemoveScreenshot(ScreenshotItem screenshot)
        {
            if (screenshot == null) return;

            // Disposed before removal; callers must not use the item afterwards.
            screenshot.Dispose();
            Screenshots.Remove(screenshot);
            RaisePropertyChanged(nameof(HasScreenshot));
            RaisePropertyChanged(nameof(ScreenshotCount));
            // Removing the last screenshot while IncludeScreenshot is checked brings back the
            // missing-screenshot error and disables submit.
            ValidateScreenshot();
           
            ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Removes all screenshots from the collection
        /// </summary>
        private void RemoveAllScreenshots()
        {
            // Disposes each item from a snapshot list, then empties the collection in one Clear.
            foreach (var screenshot in Screenshots.ToList())
            {
                screenshot.Dispose();
            }
            Screenshots.Clear();
            RaisePropertyChanged(nameof(HasScreenshot));
            RaisePropertyChanged(nameof(ScreenshotCount));
            // If IncludeScreenshot is still checked, this leaves the missing-screenshot error set.
            ValidateScreenshot();
            ((DelegateCommand)SubmitCommand).RaiseCanExecuteChanged();
        }

        /// <summary>
        /// Shows a preview window for the selected screenshot and closes on any key press
        /// </summary>
        private void PreviewScreenshot(ScreenshotItem screenshot)
        {
            // A preview image is required; items without one are not shown.
            if (screenshot?.Preview == null)
                return;

            try
            {
                // A plain modal window sized to the image but capped at 90% of the work area in
                // each direction; past that cap the scroll viewer takes over.
                var previewWindow = new Window
                {
                    Title = $"Screenshot Preview - {screenshot.Name}",
                    WindowStartupLocation = WindowStartupLocation.CenterScreen,
                    SizeToContent = SizeToContent.WidthAndHeight,
                    MaxWidth = SystemParameters.WorkArea.Width * 0.9,
                    MaxHeight = SystemParameters.WorkArea.Height * 0.9,
                    ShowInTaskbar = false,
                    WindowStyle = WindowStyle.ToolWindow,
                    ResizeMode = ResizeMode.CanResize
                };

                // Escape, Enter and Space close the preview; other keys do nothing.
                previewWindow.KeyDown += (sender, e) =>
                {
                    if (e.Key == System.Windows.Input.Key.Escape || e.Key == System.Windows.Input.Key.Return || e.Key == System.Windows.Input.Key.Space)
                    {
                        previewWindow.Close();
                        e.Handled = true;
                    }
                };

                // Focusing on load lets KeyDown reach the window without a click first.
                previewWindow.Loaded += (sender, e) =>
                {
                    previewWindow.Focus();
                };

                var scrollViewer = new System.Windows.Controls.ScrollViewer
                {
                    HorizontalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Auto,
                    VerticalScrollBarVisibility = System.Windows.Controls.ScrollBarVisibility.Auto
                };

                // Stretch None shows the image at its own size instead of scaling it to fit.
                var image = new System.Windows.Controls.Image
                {
                    Source = screenshot.Preview,
                    Stretch = System.Windows.Media.Stretch.None
                };

                scrollViewer.Content = image;
                previewWindow.Content = scrollViewer;

                // ShowDialog blocks until the preview closes.
                previewWindow.ShowDialog();
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while previewing screenshot", ex);
                MessageDialogService?.ShowError("Failed to preview screenshot.", "Preview Error");
            }
        }

        /// <summary>
        /// Encodes the screenshot(s) to base64 string
        /// </summary>
        private string GetScreenshotBase64()
        {
            // Returns null when there is nothing to send; the caller then sends no screenshot and
            // no file name.
            if (!HasScreenshot) return null;

            try
            {
                // One screenshot is sent as the encoded image itself; two or more go into a ZIP.
                // SubmitFeedbackAsync picks the file name with the same count test.
                if (Screenshots.Count == 1)
                {
                    var screenshot = _screenshots[0];
                    using (var stream = new MemoryStream())
                    {
                        // JPEG at quality 80 when the system has a JPEG encoder; otherwise the
                        // bytes are PNG.
                        var encoder = GetJpegEncoder();
                        if (encoder != null)
                        {
                            var encoderParams = new EncoderParameters(1);
                            encoderParams.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 80L);
                            screenshot.Bitmap.Save(stream, encoder, encoderParams);
                        }
                        else
                        {
                            screenshot.Bitmap.Save(stream, ImageFormat.Png);
                        }
                        return Convert.ToBase64String(stream.ToArray());
                    }
                }
                using (var zipStream = new MemoryStream())
                {
                    // leaveOpen is true, so disposing the archive writes the ZIP's central
                    // directory without closing zipStream; the stream is read only after this
                    // block ends.
                    using (var archive = new ZipArchive(zipStream, ZipArchiveMode.Create, true))
                    {
                        // Entry names are tracked ignoring case.
                        var usedNames = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                        int index = 1;
                        foreach (var screenshot in Screenshots)
                        {
                            // Falls back to screenshot-N, with N the 1-based position, when the
                            // name is blank.
                            var baseName = SanitizeFileName(screenshot.Name) ?? $"screenshot-{index}";
                            var name = baseName;
                            int counter = 2;
                            // Example: "Settings.png" and "settings.jpg" sanitize to "Settings"
                            // and "settings". The first entry is "Settings.jpg"; "settings.jpg"
                            // then clashes ignoring case, so the second becomes "settings
                            // (2).jpg".
                            while (!usedNames.Add(name + ".jpg"))
                            {
                                name = $"{baseName} ({counter})";
                                counter++;
                            }
                            // Every entry gets a .jpg extension, whichever encoder is used.
                            var entry = archive.CreateEntry(name + ".jpg", CompressionLevel.Optimal);
                            using (var entryStream = entry.Open())
                            using (var imageStream = new MemoryStream())
                            {
                                var encoder = GetJpegEncoder();
                                if (encoder != null)
                                {
                                    var encoderParams = new EncoderParameters(1);
                                    encoderParams.Param[0] = new EncoderParameter(System.Drawing.Imaging.Encoder.Quality, 80L);
                                    screenshot.Bitmap.Save(imageStream, encoder, encoderParams);
                                }
                                else
                                {
                                    screenshot.Bitmap.Save(imageStream, ImageFormat.Png);
                                }
                                // Each image is encoded into its own buffer first, then rewound
                                // and copied into the entry.
                                imageStream.Position = 0;
                                imageStream.CopyTo(entryStream);
                            }
                            index++;
                        }
                    }
                    zipStream.Position = 0;
                    return Convert.ToBase64String(zipStream.ToArray());
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while encoding screenshots for feedback", ex);
                // Any encoding failure drops all screenshots from the payload instead of sending a
                // partial set.
                return null;
            }
        }

        /// <summary>
        /// Sanitizes a file name to be safe for use in a zip archive
        /// </summary>
        private string SanitizeFileName(string fileName)
        {
            // Blank names return null so the caller's numbered fallback applies.
            if (string.IsNullOrWhiteSpace(fileName))
                return null;

            var invalidChars = System.IO.Path.GetInvalidFileNameChars();
            // Each invalid character becomes an underscore; for example "a/b.png" splits at "/"
            // into "a" and "b.png", giving "a_b.png".
            var sanitized = string.Join("_", fileName.Split(invalidChars));
            // The extension is stripped because the caller adds .jpg, so "a_b.png" becomes "a_b".
            // Everything from the last dot on is dropped, even when that dot is part of a window
            // title.
            sanitized = System.IO.Path.GetFileNameWithoutExtension(sanitized);
            return sanitized;
        }

        /// <summary>
        /// Gets the JPEG encoder for image compression
        /// </summary>
        private static ImageCodecInfo GetJpegEncoder()
        {
            // Looks up the installed GDI+ JPEG codec by its format GUID. When none is found the
            // result is null, and callers then save PNG.
            return ImageCodecInfo.GetImageEncoders()
                .FirstOrDefault(c => c.FormatID == ImageFormat.Jpeg.Guid);
        }

        /// <summary>
        /// Collects all diagnostics (ProgramData + AppData + reports) safely into one in-memory ZIP and returns Base64 string
        /// </summary>
        private string GetZippedLogsBase64()
        {
            try
            {
                // LogCollector writes the diagnostics ZIP to a temporary file and returns its
                // path; an empty path or a missing file means no logs are sent.
                var tempZipPath = LogCollector.CollectToTempZip();
                if (string.IsNullOrEmpty(tempZipPath) || !File.Exists(tempZipPath))
                    return null;

                // The temp file is deleted in finally whether or not reading succeeds. A failed
                // delete is ignored, so it cannot replace the result or the read error.
                try
                {
                    var bytes = File.ReadAllBytes(tempZipPath);
                    return Convert.ToBase64String(bytes);
                }
                finally
                {
                    // 🧹 Clean up after reading
                    try { File.Delete(tempZipPath); } catch { /* ignore cleanup errors */ }
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while collecting logs for feedback", ex);
                return null;
            }
        }

        /// <summary>
        /// Gets the application version
        /// </summary>
        private static string GetAppVersion()
        {
            try
            {
                // Version of the entry assembly; "Unknown" when there is no entry assembly or
                // version, or when the lookup throws.
                return System.Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString() ?? "Unknown";
            }
            catch
            {
                return "Unknown";
            }
        }

        /// <summary>
        /// Gets the license key from core settings
        /// </summary>
        private string GetLicenseKey()
        {
            try
            {
                // Null when the settings service is missing or returns no settings; errors are
                // logged and also give null.
                return _coreSettingsService?.GetCoreSettings()?.LicenseKey;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while retrieving license key for feedback", ex);
                return null;
            }
        }

        /// <summary>
        /// Gets the company name from license service
        /// </summary>
        private async Task<string> GetCompanyNameAsync()
        {
            try
            {
                if (_licenseService == null) return null;
                // After ConfigureAwait(false), the caller's continuation may resume off the UI
                // thread.
                var license = await _licenseService.GetLicense().ConfigureAwait(false);
                return license?.CompanyName;
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while retrieving company name for feedback", ex);
                return null;
            }
        }



        /// <summary>
        /// Submits the feedback to the API
        /// </summary>
        private async Task SubmitFeedbackAsync()
        {
            // IsLoading is set before anything else, and the finally block clears it on every
            // path, including cancellation and errors.
            IsLoading = true;
            StatusMessage = "Submitting feedback...";

            try
            {
                // Each helper below returns null on failure instead of throwing, so a missing
                // license key, company name, screenshot set or log set just leaves that payload
                // field empty.
                var licenseKey = GetLicenseKey();
                var companyName = await GetCompanyNameAsync().ConfigureAwait(false);
                // Screenshots and logs are gathered only when their boxes are checked. This
                // happens after an awaited call with ConfigureAwait(false), so the work may run
                // off the UI thread.
                var screenshotBase64 = IncludeScreenshot ? GetScreenshotBase64() : null;
                var logsBase64 = IncludeLogs ? GetZippedLogsBase64() : null;

                string screenshotFilename = null;
                if (screenshotBase64 != null)
                {
                    // A count above 1 matches the ZIP branch of GetScreenshotBase64; a single
                    // screenshot is named screenshot.jpg.
                    screenshotFilename = Screenshots.Count > 1 ? "screenshots.zip" : "screenshot.jpg";
                }

                // The email is included only when contact is allowed, so an address typed with
                // contact off is not sent. Logs get the diagnostics.zip name only when present.
                var payload = new FeedbackPayload
                {
                    FeedbackType = FeedbackType,
                    FeedbackText = FeedbackText,
                    Email = CanContact ? EmailAddress : null,
                    ScreenshotBase64 = screenshotBase64,
                    ScreenshotFilename = screenshotFilename,
                    LogsBase64 = logsBase64,
                    LogsFilename = logsBase64 != null ? "diagnostics.zip" : null,
                    AppVersion = GetAppVersion(),
                    MachineName = Environment.MachineName,
                    LicenseKey = licenseKey,
                    CompanyName = companyName,
                    IsPrivatePreview = false,
                    PrivatePreviewVersion = null,
                    
                };

                // If the service throws OperationCanceledException for _cancellationToken, the
                // status reports a cancelled submission.
                var success = await _feedbackService.SubmitFeedbackAsync(payload, _cancellationToken).ConfigureAwait(false);

                if (success)
                {
                    StatusMessage = "Thank you for your feedback!";
                    InvokeOnUIThread(() =>
                    {
                        // Set through the UI thread because this code may be on a pool thread
                        // here; it also disables SubmitCommand.
                        IsSubmitted = true;
                    });

                    // Keeps the thank-you message visible for 1.5 seconds before the window is
                    // asked to close.
                    await Task.Delay(1500).ConfigureAwait(false);

                    // Close the window using EventHandler invocation
                    InvokeOnUIThread(() =>
                    {
                        CloseRequested?.Invoke(this, EventArgs.Empty);
                    });
                }
                else
                {
                    // A false result leaves IsSubmitted false, so the user can submit again once
                    // IsLoading clears.
                    StatusMessage = "Failed to submit feedback. Please try again.";
                }
            }
            catch (OperationCanceledException)
            {
                StatusMessage = "Submission was cancelled.";
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while submitting feedback", ex);
                StatusMessage = "An error occurred. Please try again.";
            }
            finally
            {
                IsLoading = false;
            }
        }

        /// <summary>
        /// Cancels and closes the window
        /// </summary>
        private void OnCancel()
        {
            // Closing is left to whoever handles CloseRequested; with no subscriber nothing
            // happens.
            CloseRequested?.Invoke(this, EventArgs.Empty);
        }
        #endregion

        #region Dispose

        /// <summary>
        /// Disposes the view model and cleans up screenshot resources
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            // Only on explicit disposal: each remaining screenshot is disposed and the collection
            // emptied before the base class cleans up.
            if (disposing && _screenshots != null)
            {
                foreach (var screenshot in _screenshots)
                {
                    screenshot?.Dispose();
                }
                _screenshots.Clear();
            }
            
            base.Dispose(disposing);
        }

        #endregion
    }
}
