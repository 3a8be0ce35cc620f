/*
 * Setting Enabled true on a UIElement makes the element focusable and hooks KeyDown. A Space or
 * Enter press without modifiers, coming from the element itself or from a non-focusable child, is
 * then turned into synthesized left-button mouse events on the element according to the Gesture
 * value, which defaults to Click. ClickCount has no public setter, so it is written through a
 * setter found by reflection when the type initializes.
 */
using System;
using System.Reflection;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;

namespace CalteVan.Behaviors
{
    public static class KeyboardClick
    {
        public static readonly DependencyProperty EnabledProperty =
            DependencyProperty.RegisterAttached(
                "Enabled",
                typeof(bool),
                typeof(KeyboardClick),
                new PropertyMetadata(false, OnEnabledChanged));

        public static readonly DependencyProperty GestureProperty =
            DependencyProperty.RegisterAttached(
                "Gesture",
                typeof(KeyboardClickGesture),
                typeof(KeyboardClick),
                new PropertyMetadata(KeyboardClickGesture.Click));

        /// <summary>
        /// This is null when no non-public setter is found; NewClick then leaves the count at the
        /// value the constructor gave.
        /// </summary>
        private static readonly MethodInfo? ClickCountSetter = typeof(MouseButtonEventArgs)
            .GetProperty(nameof(MouseButtonEventArgs.ClickCount))
            ?.GetSetMethod(true);

        public static bool GetEnabled(DependencyObject element)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            return (bool)element.GetValue(EnabledProperty);
        }

        public static void SetEnabled(DependencyObject element, bool value)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            element.SetValue(EnabledProperty, value);
        }

        public static KeyboardClickGesture GetGesture(DependencyObject element)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            return (KeyboardClickGesture)element.GetValue(GestureProperty);
        }

        public static void SetGesture(DependencyObject element, KeyboardClickGesture value)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            element.SetValue(GestureProperty, value);
        }

        private static void OnEnabledChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (!(d is UIElement element))
            {
                return;
            }

            // Removing first prevents a duplicate subscription; turning Enabled off removes the
            // handler but keeps the focus settings that MakeReachable applied.
            element.KeyDown -= OnKeyDown;
            if (e.NewValue is bool enabled && enabled)
            {
                MakeReachable(element);
                element.KeyDown += OnKeyDown;
            }
        }

        // Makes the element focusable and, for a Control, a tab stop, unless the caller
        // has set these values locally.
        private static void MakeReachable(UIElement element)
        {
            // Only a missing local value counts as not set by the caller; a value coming from a
            // style is replaced, since a local value outranks it.
            if (element.ReadLocalValue(UIElement.FocusableProperty) == DependencyProperty.UnsetValue)
            {
                element.Focusable = true;
            }

            if (element is Control control
                && control.ReadLocalValue(Control.IsTabStopProperty) == DependencyProperty.UnsetValue)
            {
                control.IsTabStop = true;
            }
        }

        private static void OnKeyDown(object sender, KeyEventArgs e)
        {
            if (e.Handled || !(sender is UIElement element))
            {
                return;
            }

            if (!ShouldActivate(element, e))
            {
                return;
            }

            var gesture = GetGesture(element);

            // Space does not raise the double-click gesture.
            if (e.Key == Key.Space && gesture == KeyboardClickGesture.DoubleClick)
            {
                // Returning without handling leaves the Space press to other handlers, so only
                // Enter triggers the double-click gesture.
                return;
            }

            // When Raise fails, the key stays unhandled and reaches the element's other handlers.
            if (Raise(element, gesture))
            {
                e.Handled = true;
            }
        }

        private static bool ShouldActivate(UIElement element, KeyEventArgs e)
        {
            if (!element.IsEnabled)
            {
                return false;
            }

            if (!IsActivationKey(e.Key, Keyboard.Modifiers))
            {
                return false;
            }

            return IsOwnKeyPress(element, e.OriginalSource);
        }

        // Activation keys: Space and Enter, without modifiers.
        internal static bool IsActivationKey(Key key, ModifierKeys modifiers)
        {
            // Key.Return is the same key as Enter; Shift+Enter or Ctrl+Space gives false.
            return (key == Key.Space || key == Key.Return) && modifiers == ModifierKeys.None;
        }

        // The key press belongs to the element when it is the original source, or when
        // the original source is not a focusable element of its own.
        internal static bool IsOwnKeyPress(UIElement element, object originalSource)
        {
            if (ReferenceEquals(element, originalSource))
            {
                return true;
            }

            var source = originalSource as UIElement;
            // Example: Enter typed in a focused TextBox inside the element comes from a focusable
            // source, so it does not click the element; a source that is not a UIElement counts as
            // the element's own press.
            return source == null || !source.Focusable;
        }

        // Synthesizes the mouse events of a click (or a double click) on the element.
        internal static bool Raise(UIElement element, KeyboardClickGesture gesture)
        {
            // Without a primary mouse device, no event arguments can be built, so false is
            // returned and the key stays unhandled.
            var device = Mouse.PrimaryDevice;
            if (device == null)
            {
                return false;
            }

            var timestamp = Environment.TickCount;

            if (gesture == KeyboardClickGesture.DoubleClick)
            {
                if (element is Control control)
                {
                    // A Control gets MouseDoubleClick directly; other elements, which have no such
                    // event, get a MouseLeftButtonDown with ClickCount 2 for handlers that check
                    // the count.
                    control.RaiseEvent(NewClick(device, timestamp, Control.MouseDoubleClickEvent, control, 2));
                    return true;
                }

                element.RaiseEvent(NewClick(device, timestamp, UIElement.MouseLeftButtonDownEvent, element, 2));
                return true;
            }

            // A single click is a down followed by an up, both with the same timestamp and
            // ClickCount 1.
            element.RaiseEvent(NewClick(device, timestamp, UIElement.MouseLeftButtonDownEvent, element, 1));
            element.RaiseEvent(NewClick(device, timestamp, UIElement.MouseLeftButtonUpEvent, element, 1));
            return true;
        }

        /// <summary>
        /// Reports whether a ClickCount other than the constructor's value can actually be written.
        /// </summary>
        internal static bool CanSetClickCount => ClickCountSetter != null;

        private static MouseButtonEventArgs NewClick(
            MouseDevice device,
            int timestamp,
            RoutedEvent routedEvent,
            UIElement source,
            int clickCount)
        {
            var args = new MouseButtonEventArgs(device, timestamp, MouseButton.Left)
            {
                RoutedEvent = routedEvent,
                Source = source,
            };

            // ClickCount has no public setter; set it through reflection when it differs.
            if (clickCount != args.ClickCount)
            {
                ClickCountSetter?.Invoke(args, new object[] { clickCount });
            }

            return args;
        }
    }
}
