/*
 * Setting the attached property true on a Window hooks KeyDown and Loaded. Escape then sets
 * DialogResult to false on a modally shown window, unless the window registers its own Escape
 * access key. A window without an owner is given the first active, loaded and visible window of
 * the same dispatcher that would not form an ownership cycle; this is tried once right away and
 * again on each Loaded. Modal state is read from a private Window field through reflection, and
 * when that field is absent, the attempt to set DialogResult decides instead.
 */
using System;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using System.Windows;
using System.Windows.Input;

namespace CalteVan.Behaviors
{
    public static class DialogBehavior
    {
        internal const string EscapeAccessKey = "\u001B";
        private const int MaxOwnerChainDepth = 64;
        /// <summary>
        /// This is null when Window has no field by this name; IsShowingAsDialog then answers
        /// false, and TryDismissDialog skips its modal check.
        /// </summary>
        private static readonly FieldInfo? ShowingAsDialogField = typeof(Window)
            .GetField("_showingAsDialog", BindingFlags.Instance | BindingFlags.NonPublic);

        public static readonly DependencyProperty EnableAccessibleDialogProperty =
            DependencyProperty.RegisterAttached(
                "EnableAccessibleDialog",
                typeof(bool),
                typeof(DialogBehavior),
                new PropertyMetadata(false, OnEnableAccessibleDialogChanged));

        public static bool GetEnableAccessibleDialog(DependencyObject element)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            return (bool)element.GetValue(EnableAccessibleDialogProperty);
        }

        public static void SetEnableAccessibleDialog(DependencyObject element, bool value)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            element.SetValue(EnableAccessibleDialogProperty, value);
        }

        private static void OnEnableAccessibleDialogChanged(
            DependencyObject d,
            DependencyPropertyChangedEventArgs e
        )
        {
            if (d is not Window window)
            {
                return;
            }

            if (DesignerProperties.GetIsInDesignMode(window))
            {
                return;
            }

            // Unsubscribing first keeps a repeated true from adding second handlers, and it leaves
            // a window switched to false with none.
            window.KeyDown -= OnWindowKeyDown;
            window.Loaded -= OnWindowLoaded;

            if (e.NewValue is bool enabled && enabled)
            {
                window.KeyDown += OnWindowKeyDown;
                window.Loaded += OnWindowLoaded;
                // The attempt runs now for a window that already has a candidate available; the
                // Loaded handler repeats it later.
                TryResolveOwner(window);
            }
        }

        private static void OnWindowKeyDown(object? sender, KeyEventArgs e)
        {
            if (e == null || sender is not Window window)
            {
                return;
            }

            // Escape is left to a dialog that registers its own Escape access key
            // (for example a Cancel button).
            if (!ShouldHandleEscape(e.Key, e.Handled, HasEscapeAccessKey(window)))
            {
                return;
            }

            if (TryDismissDialog(window))
            {
                e.Handled = true;
            }
        }

        private static void OnWindowLoaded(object? sender, RoutedEventArgs e)
        {
            if (sender is Window window)
            {
                TryResolveOwner(window);
            }
        }

        internal static bool ShouldHandleEscape(
            Key key,
            bool alreadyHandled,
            bool escapeIsRegistered
        )
        {
            // Example: Escape, not yet handled, in a window without an Escape access key gives
            // true; any other key, an already handled event or a registered key gives false.
            return key == Key.Escape && !alreadyHandled && !escapeIsRegistered;
        }

        // A registered Escape access key means the dialog handles Escape itself.
        // A null window or a missing presentation source counts as registered,
        // so nothing is dismissed.
        internal static bool HasEscapeAccessKey(Window? window)
        {
            if (window == null)
            {
                return true;
            }

            var source = PresentationSource.FromVisual(window);
            // FromVisual is null while the window has no presentation source, for instance before
            // it is shown.
            return source == null
                || System.Windows.Input.AccessKeyManager.IsKeyRegistered(source, EscapeAccessKey);
        }

        internal static bool TryDismissDialog(Window? window)
        {
            if (window == null)
            {
                return false;
            }

            // Only a window shown with ShowDialog() is dismissed. When the framework field
            // is unavailable, setting DialogResult on a modeless window throws and is caught below.
            if (ShowingAsDialogField != null && !IsShowingAsDialog(window))
            {
                return false;
            }

            try
            {
                // Setting DialogResult closes a modal window; on a window not shown modally it
                // throws InvalidOperationException, which becomes false here.
                window.DialogResult = false;
                return true;
            }
            catch (InvalidOperationException)
            {
                return false;
            }
        }

        internal static bool IsShowingAsDialog(Window window)
        {
            if (window == null || ShowingAsDialogField == null)
            {
                return false;
            }

            return ShowingAsDialogField.GetValue(window) is bool showingAsDialog && showingAsDialog;
        }

        internal static bool TryResolveOwner(Window window)
        {
            // A window that already has an owner, or one already shown modally, is left alone.
            if (window == null || window.Owner != null || IsShowingAsDialog(window))
            {
                return false;
            }

            var application = Application.Current;
            // Application.Windows is only read on the application's dispatcher thread, so a window
            // running on another thread gets no owner.
            if (application == null || application.Dispatcher != window.Dispatcher)
            {
                return false;
            }

            // Snapshot Application.Windows; enumeration fails if the collection
            // changes while it is being read.
            System.Collections.Generic.List<Window> windows;
            try
            {
                windows = application.Windows.Cast<Window>().ToList();
            }
            catch (InvalidOperationException)
            {
                return false;
            }

            // The first window in Application.Windows order that is both active and eligible wins;
            // when no window is active, none is chosen.
            var owner = SelectOwner(window, windows, candidate =>
                candidate.IsActive && IsEligibleOwner(window, candidate));

            if (owner == null)
            {
                return false;
            }

            try
            {
                window.Owner = owner;
                return true;
            }
            catch (InvalidOperationException)
            {
                // Assigning the owner can throw; the window then stays without an owner.
                return false;
            }
            catch (ArgumentException)
            {
                return false;
            }
        }

        // The first candidate other than the target that the eligibility predicate accepts.
        internal static Window? SelectOwner(
            Window target,
            System.Collections.Generic.IEnumerable<Window> candidates,
            Func<Window, bool> isEligible
        )
        {
            if (target == null || candidates == null || isEligible == null)
            {
                return null;
            }

            // Null entries and the target itself are skipped before the predicate runs, so the
            // predicate never sees the target.
            return candidates.FirstOrDefault(candidate =>
                candidate != null && candidate != target && isEligible(candidate));
        }

        internal static bool IsEligibleOwner(Window target, Window candidate)
        {
            if (target == null || candidate == null || ReferenceEquals(target, candidate))
            {
                return false;
            }

            if (candidate.Dispatcher != target.Dispatcher)
            {
                return false;
            }

            // A window that is loaded but hidden, or visible but not yet loaded, is not a
            // candidate.
            if (!candidate.IsLoaded || !candidate.IsVisible)
            {
                return false;
            }

            // Assignment throws on cyclic ownership. Topology (main -> dialog) makes a cycle
            // practically impossible; the guard is defensive against lifetime-ordering surprises.
            return !OwnsTransitively(target, candidate);
        }

        /// <summary>
        /// Walks the candidate's Owner chain: if target A already owns B, the chain from B reaches
        /// A, so B cannot become A's owner.
        /// </summary>
        private static bool OwnsTransitively(Window owner, Window candidate)
        {
            var current = candidate;
            // The walk stops after 64 links, so a longer chain is treated as not containing the
            // owner.
            for (var depth = 0; current != null && depth < MaxOwnerChainDepth; depth++)
            {
                if (ReferenceEquals(current, owner))
                {
                    return true;
                }

                current = current.Owner;
            }

            return false;
        }
    }
}
