using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using System.Windows.Media;
using CalteVan.UIResources;

namespace CalteVan.View.ConfigurationWizard
{
    public partial class ConfigurationWizardView : BaseWindow
    {
        /// <summary>
        /// Caps the retries after the first focus pass, so at most six passes run per scheduling.
        /// </summary>
        private const int MaxInitialFocusAttempts = 5;
        /// <summary>
        /// Focus is only forced into the wizard during this window after showing or reactivation,
        /// so later user focus choices are never overridden.
        /// </summary>
        private static readonly TimeSpan FocusGuardWindow = TimeSpan.FromSeconds(2);

        private bool _focusGuardArmed;
        private DateTime _focusGuardExpiresAtUtc;
        private int _initialFocusAttempts;

        public ConfigurationWizardView()
        {
            InitializeComponent();

            ContentRendered += OnContentRendered;
            Activated += OnActivatedSeedFocus;
            PreviewKeyDown += OnPreviewKeyDownEnsureFocusInside;
            WizardTabs.PreviewKeyDown += WizardTabs_PreviewKeyDown;
            WizardTabs.AddHandler(
                UIElement.GotKeyboardFocusEvent,
                new KeyboardFocusChangedEventHandler(WizardTabs_GotKeyboardFocus),
                true);
            IsKeyboardFocusWithinChanged += OnIsKeyboardFocusWithinChanged;
        }

        private void OnIsKeyboardFocusWithinChanged(
            object sender,
            DependencyPropertyChangedEventArgs e)
        {
            // Only reacts when focus leaves the window while the guard is still live.
            if (IsKeyboardFocusWithin || !FocusGuardIsActive())
            {
                return;
            }

            ScheduleInitialKeyboardFocus();
        }

        private void Header_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
        {
            SafeDragMove(e);
        }

        private void OnContentRendered(object sender, EventArgs e)
        {
            // Content renders once per show; unsubscribing stops a rearm on every rerender.
            ContentRendered -= OnContentRendered;
            ArmFocusGuard();
            ScheduleInitialKeyboardFocus();
        }

        private void OnActivatedSeedFocus(object sender, EventArgs e)
        {
            if (!FocusGuardIsActive())
            {
                // Once the guard has lapsed, later activations stop seeding focus and the handler
                // removes itself.
                Activated -= OnActivatedSeedFocus;
                return;
            }

            ArmFocusGuard();
            ScheduleInitialKeyboardFocus();
        }

        private void OnPreviewKeyDownEnsureFocusInside(object sender, KeyEventArgs e)
        {
            // Recovers Tab presses that arrive while nothing inside the window holds focus, so the
            // first Tab lands on a wizard control instead of being lost.
            if (e.Key != Key.Tab || IsKeyboardFocusWithin)
            {
                return;
            }

            FrameworkElement? target = FindInitialFocusTarget();
            if (target == null)
            {
                return;
            }

            Keyboard.Focus(target);
            e.Handled = true;
        }

        private void ArmFocusGuard()
        {
            _focusGuardArmed = true;
            // Example: armed at 10:00:00.0 UTC, the guard lapses at 10:00:02.0.
            _focusGuardExpiresAtUtc = DateTime.UtcNow + FocusGuardWindow;
        }

        private bool FocusGuardIsActive()
        {
            return _focusGuardArmed && DateTime.UtcNow < _focusGuardExpiresAtUtc;
        }

        private void ScheduleInitialKeyboardFocus()
        {
            if (!FocusGuardIsActive())
            {
                return;
            }

            // ContextIdle lets layout and rendering finish first, so target controls are visible
            // and focusable.
            Dispatcher.BeginInvoke(
                new Action(MoveInitialKeyboardFocusIntoWizard),
                System.Windows.Threading.DispatcherPriority.ContextIdle);
        }

        private void MoveInitialKeyboardFocusIntoWizard()
        {
            // The queued call may run after the window unloads or the guard expires.
            if (!IsLoaded || !FocusGuardIsActive())
            {
                return;
            }

            Activate();

            FrameworkElement? target = FindInitialFocusTarget();
            if (target != null)
            {
                // Sets logical focus too, so WPF restores this element when the window is
                // reactivated.
                FocusManager.SetFocusedElement(this, target);
                Keyboard.Focus(target);
            }

            if (IsKeyboardFocusWithin)
            {
                return;
            }

            // The attempt counter is never reset, so the retry budget is shared across all
            // schedulings for the window's lifetime.
            if (_initialFocusAttempts < MaxInitialFocusAttempts)
            {
                _initialFocusAttempts++;
                Dispatcher.BeginInvoke(
                    new Action(MoveInitialKeyboardFocusIntoWizard),
                    System.Windows.Threading.DispatcherPriority.Background);
            }
        }

        private FrameworkElement? FindInitialFocusTarget()
        {
            // Preference order: configuration switcher, then selected tab header, then the
            // TabControl itself.
            if (IsFocusCandidate(ConfigurationSwitcherComboBox))
            {
                return ConfigurationSwitcherComboBox;
            }

            if (WizardTabs != null &&
                WizardTabs.ItemContainerGenerator.ContainerFromIndex(WizardTabs.SelectedIndex) is TabItem selectedTab &&
                IsFocusCandidate(selectedTab))
            {
                return selectedTab;
            }

            if (IsFocusCandidate(WizardTabs))
            {
                return WizardTabs;
            }

            return null;
        }

        private static bool IsFocusCandidate(FrameworkElement? element)
        {
            return element != null &&
                   element.IsVisible &&
                   element.IsEnabled &&
                   element.Focusable;
        }

        // Constrains the modal dialog size to the presenting window's actual bounds BEFORE the
        // window is shown. Setting Width/Height here means WPF centers it within the parent's
        // client area when WindowStartupLocation.CenterOwner takes effect.
        protected override void OnSourceInitialized(EventArgs e)
        {
            if (Owner != null)
            {
                // A zero size means the owner has not been laid out yet, so the XAML size is kept.
                // Example: an owner 1000 wide gives 940, unless MinWidth is larger.
                if (Owner.ActualWidth > 0)
                    Width = Math.Max(MinWidth, Owner.ActualWidth - 60);

                if (Owner.ActualHeight > 0)
                    Height = Math.Max(MinHeight, Owner.ActualHeight - 30);
            }

            // The size must be set before the base call, because centring on the owner uses it.
            base.OnSourceInitialized(e);
        }

        #region Tab switching keys

        private void WizardTabs_PreviewKeyDown(object sender, KeyEventArgs e)
        {
            // Tab and Right Arrow BOTH dive into the selected tab's content via the
            // shared DiveIntoContent helper.
            bool isTabKey = e.Key == Key.Tab;
            bool isArrowRight = e.Key == Key.Right &&
                                Keyboard.Modifiers == ModifierKeys.None;

            if (!isTabKey && !isArrowRight)
            {
                return;
            }

            // Only intercept when the wizard tab header itself currently has focus
            // (not focus inside a TextBox/ComboBox that might want the native behavior).
            TabItem? focusedTab = FindNavTabItem(Keyboard.FocusedElement as DependencyObject);
            if (focusedTab == null)
            {
                return;
            }

            if (isArrowRight)
            {
                // Right → focus moves into the selected tab's content.
                if (DiveIntoContent())
                {
                    e.Handled = true;
                }
                return;
            }

            bool isShiftHeld = (Keyboard.Modifiers & ModifierKeys.Shift) == ModifierKeys.Shift;
            if (!isShiftHeld)
            {
                // Forward Tab → same behaviour as Right Arrow
                if (DiveIntoContent())
                {
                    e.Handled = true;
                }
                return;
            }

            // Backward Tab → move focus to PREVIOUS PHYSICAL tab header (wrapping to the last).
            // Don't dive back into content when stepping backwards.
            List<TabItem> navTabs = GetNavigableTabItems();
            int currentIndex = navTabs.IndexOf(focusedTab);
            // The focused tab may be disabled or hidden and so missing from the navigable list.
            if (currentIndex < 0)
            {
                return;
            }

            int targetIndex = currentIndex > 0
                ? currentIndex - 1
                : navTabs.Count - 1;

            // With a single navigable tab there is nothing to move to, so the key is not consumed.
            if (targetIndex == currentIndex)
            {
                return;
            }

            // Focusing the header also selects it through the GotKeyboardFocus handler.
            navTabs[targetIndex].Focus();
            e.Handled = true;
        }

        // Shared GotKeyboardFocus handler — fires whenever keyboard focus lands on a tab header
        // (via direct .Focus() calls or the built-in TabControl arrow navigation) and makes
        // selection follow focus.
        private void WizardTabs_GotKeyboardFocus(object sender, KeyboardFocusChangedEventArgs e)
        {
            // Registered with handledEventsToo, so this also runs when the TabControl's own arrow
            // navigation has already handled the event.
            TabItem? targetTab = FindNavTabItem(e.NewFocus as DependencyObject);
            if (targetTab == null)
            {
                return;
            }

            // Only force-select when the tab is actually selectable. Disabled or hidden tabs
            // are left alone.
            if (!targetTab.IsEnabled || targetTab.Visibility != Visibility.Visible)
            {
                return;
            }

            if (!targetTab.IsSelected)
            {
                targetTab.IsSelected = true;
            }
        }

        // Moves keyboard focus into the currently-selected tab's content. Used by both Tab and
        // Right Arrow on tab headers. Returns true if focus moved into the content (with
        // TraversalRequest.First), false otherwise (no focusable children, content host not
        // available, etc.) — the caller then leaves focus on the tab header itself.
        private bool DiveIntoContent()
        {
            ContentPresenter? host = GetSelectedContentHost();
            if (host == null)
            {
                return false;
            }

            // MoveFocus returns false when the content has no focusable element, so the key falls
            // through to default handling.
            return host.MoveFocus(new TraversalRequest(FocusNavigationDirection.First));
        }

        // Retrieves the inner content presenter from the TabControl's template. Templates are
        // lazily applied, so this also forces a template realization on first access.
        private ContentPresenter? GetSelectedContentHost()
        {
            if (WizardTabs == null)
            {
                return null;
            }

            // Without an applied template, FindName finds nothing and Tab or Right would silently
            // not dive.
            WizardTabs.ApplyTemplate();
            return WizardTabs.Template?.FindName("PART_SelectedContentHost", WizardTabs)
                as ContentPresenter;
        }

        #endregion

        #region Tab navigation helpers

        // Walks up the visual + logical tree from the focused element up to the nearest
        // TabItem owned by `WizardTabs`. Returns null if focus is not on a tab header.
        private TabItem? FindNavTabItem(DependencyObject? focused)
        {
            for (DependencyObject? current = focused;
                 current != null;
                 current = GetParentObject(current))
            {
                if (current is TabItem tabItem)
                {
                    // Only navigate WithIN this specific TabControl — avoids capturing keys
                    // from a different nested TabControl if one ever exists inside a wrapper.
                    return ItemsControl.ItemsControlFromItemContainer(tabItem) == WizardTabs
                        ? tabItem
                        : null;
                }
            }

            return null;
        }

        // VisualTreeHelper.GetParent throws on non-Visual elements (FrameworkContentElement,
        // content-graph elements), which would abort the walk and leave us unable to locate
        // the enclosing TabItem. This helper returns the correct parent for both visual
        // elements and content elements so the header-focus lookup works even when the
        // focused element is nested inside a content element (e.g. Hyperlink).
        private static DependencyObject? GetParentObject(DependencyObject? child)
        {
            if (child == null)
            {
                return null;
            }

            if (child is ContentElement contentElement)
            {
                // ContentOperations.GetParent returns the logical-tree parent for content
                // elements; if no logical parent exists, fall back to the FCE Parent so the
                // visual walk can resume from shared visual ancestors.
                DependencyObject? operationsParent = ContentOperations.GetParent(contentElement);
                if (operationsParent != null)
                {
                    return operationsParent;
                }

                // Returns null for a non-framework ContentElement with no logical parent, which
                // ends the walk.
                return contentElement is FrameworkContentElement fce
                    ? fce.Parent
                    : null;
            }

            // Visual and Visual3D both support VisualTreeHelper.GetParent safely.
            if (child is System.Windows.Media.Visual || child is System.Windows.Media.Media3D.Visual3D)
            {
                return VisualTreeHelper.GetParent(child);
            }

            // Other DependencyObjects fall back to LogicalTreeHelper.
            return LogicalTreeHelper.GetParent(child);
        }

        // Returns the enabled, visible tab items in the order they appear in the TabControl.
        // Used by Shift+Tab to step to the previous adjacent tab header.
        private List<TabItem> GetNavigableTabItems()
        {
            // Only TabItem instances declared directly as items are considered; data-bound items
            // that generate containers are skipped.
            return WizardTabs.Items.OfType<TabItem>()
                             .Where(t => t.IsEnabled && t.Visibility == Visibility.Visible)
                             .ToList();
        }

        #endregion
    }
}
