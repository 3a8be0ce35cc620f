using CalteVan.Services;
using CalteVan.ViewModel.Settings.Tabs;
using System;
using System.Diagnostics;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Controls.Primitives;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Threading;

namespace CalteVan.Resources
{
    public partial class BadgeTemplates
    {
        #region 5.Global Declarations

        #region 5.1Managers And Services
        // No managers or services are used in this class
        #endregion

        #region 5.2Controls And Dependents
        private Popup _currentExpiredPopup;
        /// <summary>
        /// This is the icon the open popup belongs to. The close checks look at hover and focus on
        /// it as well as on the popup, and Escape returns focus to it.
        /// </summary>
        private FrameworkElement _currentExpiredTarget;
        #endregion

        #region 5.3Metrics
        // No metrics are used in this class
        #endregion

        #region 5.4Threads
        private DispatcherTimer _closeTimer;
        #endregion

        #region 5.5Dictionaries
        // No dictionaries are used in this class
        #endregion

        #region 5.6Lists
        // No lists are used in this class
        #endregion

        #region 5.7JsonDeserializedClass
        // No JsonDeserialized classes are used in this class
        #endregion

        #region 5.8FlowDocuments
        // No FlowDocuments are used in this class
        #endregion

        #region 5.9Strings
        // No critical strings are used in this class
        #endregion

        #region 5.10Objects
        // No complex objects are used in this class
        #endregion

        #region 5.11Bits
        // No boolean bits are used in this class
        #endregion

        #region 5.12Paths
        // No paths are used in this class
        #endregion

        #region 5.13XML
        // No XML elements are used in this class
        #endregion

        #region 5.14Bytes
        // No byte arrays or buffers are used in this class
        #endregion

        #region 5.15Tasks
        // No tasks are initialized in this class
        #endregion

        #region 5.16Booleans
        // No boolean flags are used outside of the UI bindings
        #endregion

        #region 5.17Integers
        // No integer variables are used in this class
        #endregion

        #region 5.18Numerics
        // No numeric variables are used in this class
        #endregion

        #region 5.19Doubles
        // No double variables are used in this class
        #endregion
        #endregion

        #region 10.ResourceDictionaryMethods
        //Constructor
        public BadgeTemplates()
        {
            //Init
            InitializeComponent();
        }




        //Methods

        /// <summary>
        /// Lazily initializes the timer used to auto-close the expired popup once the mouse leaves the icon and the popup.
        /// </summary>
        private void InitializeTimer()
        {
            // A single timer is shared by every badge cell and is created on the first open.
            if (_closeTimer is null)
            {
                _closeTimer = new DispatcherTimer
                {
                    Interval = TimeSpan.FromMilliseconds(200)
                };
                // Each tick is one check, 200 ms after the mouse leaves the icon cell or popup. It
                // closes only if neither the popup nor its icon has the mouse or keyboard focus.
                _closeTimer.Tick += (s, e) =>
                {
                    if (_currentExpiredPopup is not null && !_currentExpiredPopup.IsMouseOver && !_currentExpiredPopup.IsKeyboardFocusWithin)
                    {
                        if (_currentExpiredTarget is null || (!_currentExpiredTarget.IsMouseOver && !_currentExpiredTarget.IsKeyboardFocusWithin))
                        {
                            CloseExpiredPopup();
                        }
                    }
                    // Stopping on every tick makes the timer one-shot, so each later MouseLeave
                    // starts a fresh delay.
                    _closeTimer.Stop();
                };
            }
        }




        /// <summary>
        /// Click handler for the expired icon. Opens the associated expired warning popup and moves keyboard focus
        /// to its link.
        /// </summary>
        private void ExpiredIcon_Click(object sender, RoutedEventArgs e)
        {
            // Keep the click from bubbling to the product card.
            e.Handled = true;

            OpenExpiredPopup(sender as FrameworkElement);

            // Move keyboard focus into the popup so screen readers announce its contents and the link is reachable without the mouse.
            FocusExpiredPopupLink();
        }

        /// <summary>
        /// MouseEnter handler for the expired icon. Opens the expired warning popup as the cursor moves onto the icon.
        /// </summary>
        private void ExpiredIcon_MouseEnter(object sender, MouseEventArgs e)
        {
            OpenExpiredPopup(sender as FrameworkElement);
        }

        /// <summary>
        /// Opens the expired warning popup for the given icon. Only one expired popup is open at a time across all
        /// badged products, so any previously open popup is closed first.
        /// </summary>
        private void OpenExpiredPopup(FrameworkElement element)
        {
            InitializeTimer();
            // A pending close is cancelled so that moving from one icon to another cannot close
            // the popup just opened.
            _closeTimer.Stop();

            if (_currentExpiredPopup is not null)
            {
                _currentExpiredPopup.IsOpen = false;
            }

            if (element is not null && element.Parent is Grid parentGrid)
            {
                _currentExpiredTarget = element;
                // The popup is looked up by name through the parent Grid. The icon must sit
                // directly in a Grid whose namescope resolves "ExpiredPopup", otherwise nothing
                // opens.
                _currentExpiredPopup = parentGrid.FindName("ExpiredPopup") as Popup;
                if (_currentExpiredPopup is not null)
                {
                    _currentExpiredPopup.IsOpen = true;
                }
            }
        }

        /// <summary>
        /// MouseEnter handler for the expired popup itself. Cancels the pending close timer while the cursor is over
        /// the popup so the user can move onto it (e.g. toward the link) without it closing.
        /// </summary>
        private void ExpiredPopup_MouseEnter(object sender, MouseEventArgs e)
        {
            if (_closeTimer is not null)
            {
                _closeTimer.Stop();
            }
        }

        /// <summary>
        /// MouseLeave handler for the popup. Starts the close timer once the cursor leaves it.
        /// </summary>
        private void ExpiredPopup_MouseLeave(object sender, MouseEventArgs e)
        {
            // The delay starts only while a popup is open, so leaving a cell with nothing open
            // does nothing.
            if (_closeTimer is not null && _currentExpiredPopup is not null && _currentExpiredPopup.IsOpen)
            {
                _closeTimer.Start();
            }
        }

        /// <summary>
        /// MouseLeave handler for the badge cell Grid. Starts the close timer once the cursor leaves the icon cell,
        /// so the popup can be hovered without it closing.
        /// </summary>
        private void Container_MouseLeave(object sender, MouseEventArgs e)
        {
            if (_closeTimer is not null && _currentExpiredPopup is not null && _currentExpiredPopup.IsOpen)
            {
                _closeTimer.Start();
            }
        }

        /// <summary>
        /// MouseLeftButtonDown handler for the popup content border. Prevents mouse clicks from bubbling to the
        /// product card.
        /// </summary>
        private void ExpiredPopupContent_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            e.Handled = true;
        }

        /// <summary>
        /// PreviewKeyDown handler for the expired icon and popup. Closes the popup on Escape and returns keyboard
        /// focus to the icon.
        /// </summary>
        private void ExpiredPopup_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Key == Key.Escape)
            {
                // The target is captured first because CloseExpiredPopup clears the field.
                FrameworkElement target = _currentExpiredTarget;
                CloseExpiredPopup();
                target?.Focus();
                e.Handled = true;
            }
        }

        /// <summary>
        /// LostKeyboardFocus handler for the expired icon and popup. After a short deferral, if no element inside the
        /// popup or its target icon retained keyboard focus, close the popup.
        /// </summary>
        private void ExpiredPopupKeyboardFocus_LostKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Both fields can be null when focus leaves after the popup has already closed. In
            // that case there is nothing to check.
            Dispatcher dispatcher = _currentExpiredTarget?.Dispatcher ?? _currentExpiredPopup?.Dispatcher;
            if (dispatcher is null)
            {
                return;
            }

            // Defer so Keyboard.FocusedElement has updated to the new element before we check.
            dispatcher.BeginInvoke(new Action(() =>
            {
                // State is read again here because the popup may have been closed or replaced
                // between the focus change and this callback.
                if (_currentExpiredPopup is null || !_currentExpiredPopup.IsOpen)
                {
                    return;
                }

                if (_currentExpiredPopup.IsKeyboardFocusWithin)
                {
                    return;
                }

                if (_currentExpiredTarget is not null && _currentExpiredTarget.IsKeyboardFocusWithin)
                {
                    return;
                }

                CloseExpiredPopup();
            }), DispatcherPriority.Input);
        }

        /// <summary>
        /// Handles Hyperlink navigation from the popup. The popup is closed and the link is launched in the default
        /// browser; navigation is marked handled once the launch succeeds.
        /// </summary>
        private void ExpiredPopupHyperlink_RequestNavigate(object sender, System.Windows.Navigation.RequestNavigateEventArgs e)
        {
            // The popup is closed before launching, so it also closes when the launch fails.
            CloseExpiredPopup();

            try
            {
                // AbsoluteUri throws for a relative Uri. That and a failed shell launch both end
                // in the error dialog, with Handled left false.
                Process.Start(new ProcessStartInfo(e.Uri.AbsoluteUri) { UseShellExecute = true });
                e.Handled = true;
            }
            catch (Exception ex)
            {
                AccessibleMessageBoxService.ShowError($"Failed to open link: {ex.Message}",
                    "Error", PelbeFen.Enums.MessageDialogButton.OK);
            }
        }

        /// <summary>
        /// Closes the currently open expired popup, if any.
        /// </summary>
        private void CloseExpiredPopup()
        {
            if (_currentExpiredPopup is not null)
            {
                _currentExpiredPopup.IsOpen = false;
                // Once the reference is cleared, later timer ticks and deferred focus checks do
                // nothing.
                _currentExpiredPopup = null;
            }
            _currentExpiredTarget = null;
        }

        /// <summary>
        /// Moves keyboard focus into the open expired popup so screen readers announce its contents and the link is
        /// reachable without the mouse. Uses a deferred dispatcher invoke so the popup has been opened first.
        /// </summary>
        private void FocusExpiredPopupLink()
        {
            // Without a target there is no Grid to search for the link.
            Dispatcher dispatcher = _currentExpiredTarget?.Dispatcher;
            if (dispatcher is null)
            {
                return;
            }

            dispatcher.BeginInvoke(new Action(() =>
            {
                if (_currentExpiredTarget?.Parent is not Grid parentGrid)
                {
                    return;
                }

                if (parentGrid.FindName("ExpiredPopupLink") is Hyperlink link)
                {
                    // Moving focus off the icon raises its LostKeyboardFocus handler. The deferred
                    // check there then finds focus inside the popup and keeps it open.
                    System.Windows.Input.Keyboard.Focus(link);
                }
            }), DispatcherPriority.Input);
        }

        /// <summary>
        /// Click handler for the dependencies badge. Toggles the corresponding dependencies panel and closes the
        /// configurations panel when opening it, so only one secondary panel is shown at a time.
        /// </summary>
        private void DependenciesBadge_Click(object sender, RoutedEventArgs e)
        {
            // Keep the click from bubbling up to the product card.
            e.Handled = true;

            if (sender is not FrameworkElement fe)
            {
                return;
            }

            // The badge's Tag carries the ProductGroupViewModel. Without one the click is still
            // swallowed but nothing toggles.
            ProductGroupViewModel viewModel = fe.Tag as ProductGroupViewModel;
            if (viewModel is null)
            {
                return;
            }

            // The state is read once, so the close and the toggle both act on the state from
            // before the click.
            bool isCurrentlyOpen = viewModel.IsDepsOpen;

            // When opening dependencies, close any open configurations panel so only one secondary panel is shown.
            if (!isCurrentlyOpen)
            {
                viewModel.IsConfigsOpen = false;
            }

            // Toggle the dependencies panel visibility.
            viewModel.IsDepsOpen = !isCurrentlyOpen;
        }
        #region MissingCloudContentMethods
        /// <summary>
        /// Mouse button down handler for the missing cloud content icon. Opens the link held in the icon's Tag in the
        /// default browser on double click (ClickCount equal to 2). Every click is marked Handled so the product card
        /// does not toggle selection.
        /// </summary>
        private void MissingCloudContentIcon_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            // Prevent the click from bubbling up to the product card selection handler.
            e.Handled = true;

            // Only the second click of a sequence opens the link. Single clicks and a third rapid
            // click (ClickCount 3) are ignored.
            if (e.ClickCount != 2)
            {
                return;
            }

            // The Tag must hold the URL as a string. An empty or whitespace value is ignored
            // without a message.
            if (sender is not FrameworkElement fe || fe.Tag is not string uri || string.IsNullOrWhiteSpace(uri))
            {
                return;
            }

            try
            {
                // UseShellExecute makes the shell open the URL with the default handler instead of
                // treating it as an executable path.
                Process.Start(new ProcessStartInfo(uri) { UseShellExecute = true });
            }
            catch (Exception ex)
            {
                AccessibleMessageBoxService.ShowError($"Failed to open link: {ex.Message}",
                    "Error", PelbeFen.Enums.MessageDialogButton.OK);
            }
        }
        #endregion
        #endregion
    }
}
