/*
 * LiveRegion announces text changes on WPF elements to assistive technology. Setting LiveSetting
 * copies the value to the runtime's own live setting when one is found, then binds two private
 * attached properties to the element's Visibility and to its text or content property. The change
 * callbacks of those private properties use ShouldAnnounce to decide whether to call Announce.
 * Announce raises the internal Announced event and, when the runtime defines a LiveRegionChanged
 * automation event and a client is listening, raises that event on the element's automation peer.
 * Runtime support is looked up once, when the type is first initialised.
 */
using System.ComponentModel;
using System.Windows;
using System.Windows.Automation;
using System.Windows.Automation.Peers;
using System.Windows.Controls;
using System.Windows.Data;

namespace CalteVan.Behaviors
{
    /// <summary>
    /// Attached properties that enable WCAG 4.1.3 Status Messages on
    /// dynamically-updated text. Set <c>LiveRegion.LiveSetting</c>
    /// to <c>Polite</c> (or <c>Assertive</c> for time-critical alerts) on any
    /// element whose text content changes after page load, and LiveRegion
    /// will announce the new content once per change.
    /// </summary>
    /// <remarks>
    /// This behavior observes the element's text or content property and its
    /// visibility, and raises LiveRegionChanged manually when the announced
    /// text actually changes while the element is visible, or when the element
    /// becomes visible with non-empty text. The setting is also mirrored to the
    /// runtime's own live setting where the runtime provides one.
    /// </remarks>
    public static class LiveRegion
    {
        public static readonly DependencyProperty LiveSettingProperty =
            DependencyProperty.RegisterAttached(
                "LiveSetting",
                typeof(LiveRegionSetting),
                typeof(LiveRegion),
                new PropertyMetadata(LiveRegionSetting.Off, OnLiveSettingChanged));

        /// <summary>
        /// Private copy of the tracked text or content, bound one-way so that its change callback
        /// runs whenever the source property changes.
        /// </summary>
        private static readonly DependencyProperty AnnouncedTextProperty =
            DependencyProperty.RegisterAttached(
                "AnnouncedText",
                typeof(object),
                typeof(LiveRegion),
                new PropertyMetadata(null, OnAnnouncedTextChanged));

        /// <summary>
        /// The default is Visible, so binding a visible element raises no change. A hidden element
        /// is bound as Hidden or Collapsed, and its later switch to Visible fires the callback.
        /// </summary>
        private static readonly DependencyProperty AnnouncedVisibilityProperty =
            DependencyProperty.RegisterAttached(
                "AnnouncedVisibility",
                typeof(Visibility),
                typeof(LiveRegion),
                new PropertyMetadata(Visibility.Visible, OnAnnouncedVisibilityChanged));

        /// <summary>
        /// Null when AutomationProperties has no public static LiveSettingProperty field.
        /// </summary>
        internal static DependencyProperty? RuntimeLiveSettingProperty { get; } = ResolveRuntimeLiveSettingProperty();

        /// <summary>
        /// Null when AutomationEvents has no LiveRegionChanged member.
        /// </summary>
        internal static AutomationEvents? RuntimeLiveRegionChangedEvent { get; } = ResolveRuntimeLiveRegionChangedEvent();

        /// <summary>
        /// Raised with a null sender on every announcement, whether or not an automation event
        /// follows.
        /// </summary>
        internal static event System.EventHandler<LiveRegionAnnouncedEventArgs>? Announced;

        public static LiveRegionSetting GetLiveSetting(DependencyObject element)
        {
            if (element is null)
            {
                throw new System.ArgumentNullException(nameof(element));
            }
            return (LiveRegionSetting)element.GetValue(LiveSettingProperty);
        }

        public static void SetLiveSetting(DependencyObject element, LiveRegionSetting value)
        {
            if (element is null)
            {
                throw new System.ArgumentNullException(nameof(element));
            }
            element.SetValue(LiveSettingProperty, value);
        }

        internal static bool IsSupportedByRuntime =>
            RuntimeLiveSettingProperty is not null && RuntimeLiveRegionChangedEvent.HasValue;

        private static void OnLiveSettingChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not UIElement element || DesignerProperties.GetIsInDesignMode(element))
            {
                return;
            }

            // Any value that is not a LiveRegionSetting is treated as Off.
            var setting = e.NewValue is LiveRegionSetting typedSetting ? typedSetting : LiveRegionSetting.Off;
            // The result is discarded, so a failed copy does not stop the bindings from being set
            // up.
            _ = MirrorToRuntimeLiveSetting(element, setting);

            // Clearing both bindings resets the private properties to their defaults, so changing
            // the setting again does not leave stale bindings behind.
            BindingOperations.ClearBinding(element, AnnouncedVisibilityProperty);
            BindingOperations.ClearBinding(element, AnnouncedTextProperty);

            // Off: leave the element alone once binding opt-in is cleared.
            if (setting == LiveRegionSetting.Off)
            {
                return;
            }

            // Elements of other types get no bindings and are never announced by this class.
            var trackedProperty = ResolveTrackedProperty(element);
            if (trackedProperty is null)
            {
                return;
            }

            BindingOperations.SetBinding(element, AnnouncedVisibilityProperty, new Binding
            {
                Path   = new PropertyPath(UIElement.VisibilityProperty),
                Source = element,
                Mode   = BindingMode.OneWay
            });
            // The text property was just reset to null, so this binding itself counts as a change.
            // Non-blank text on a visible element is announced as soon as the setting turns on.
            BindingOperations.SetBinding(element, AnnouncedTextProperty, new Binding
            {
                Path   = new PropertyPath(trackedProperty),
                Source = element,
                Mode   = BindingMode.OneWay
            });
        }

        private static void OnAnnouncedTextChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            if (d is not UIElement element)
            {
                return;
            }

            // Reads the element's real visibility, not the bound copy.
            var isVisible = element.Visibility == Visibility.Visible;
            if (ShouldAnnounce(e.OldValue, e.NewValue, isVisible))
            {
                Announce(element, ToAnnouncedString(e.NewValue));
            }
        }

        private static void OnAnnouncedVisibilityChanged(DependencyObject d, DependencyPropertyChangedEventArgs e)
        {
            // Only a change to Visible announces. Hiding an element stays silent.
            if (d is not UIElement element || !Equals(e.NewValue, Visibility.Visible))
            {
                return;
            }

            var text = ToAnnouncedString(element.GetValue(AnnouncedTextProperty));

            if (!string.IsNullOrWhiteSpace(text))
            {
                Announce(element, text);
            }
        }

        /// <summary>
        /// For example, "3 items" to "3 items" gives false, null to "4 items" gives true, and any
        /// value to "  " gives false. A hidden element always gives false.
        /// </summary>
        internal static bool ShouldAnnounce(object? oldValue, object? newValue, bool isVisible)
        {
            if (!isVisible)
            {
                return false;
            }

            var newText = ToAnnouncedString(newValue);
            if (string.IsNullOrWhiteSpace(newText))
            {
                return false;
            }

            // Ordinal comparison, so "Saved" to "saved" is treated as a change and announced.
            return !string.Equals(ToAnnouncedString(oldValue), newText, System.StringComparison.Ordinal);
        }

        internal static DependencyProperty? ResolveTrackedProperty(DependencyObject element)
        {
            // TextBox and TextBlock are matched by their own arms. ContentControl is last, so it
            // catches Button, Label and other content hosts.
            return element switch
            {
                TextBlock => TextBlock.TextProperty,
                TextBox => TextBox.TextProperty,
                AccessText => AccessText.TextProperty,
                ContentControl => ContentControl.ContentProperty,
                _ => null
            };
        }

        /// <summary>
        /// Null becomes empty. A non-string is formatted in the current culture, so 1.5 can become
        /// "1,5" where a comma is the decimal separator.
        /// </summary>
        internal static string ToAnnouncedString(object? value)
        {
            return value switch
            {
                null => string.Empty,
                string text => text,
                _ => System.Convert.ToString(value, System.Globalization.CultureInfo.CurrentCulture) ?? string.Empty
            };
        }

        internal static bool MirrorToRuntimeLiveSetting(DependencyObject element, LiveRegionSetting setting)
        {
            var runtimeProperty = RuntimeLiveSettingProperty;
            if (element is null || runtimeProperty is null)
            {
                return false;
            }

            try
            {
                // Maps by integer value, so each LiveRegionSetting member becomes the runtime enum
                // member with the same number. A type mismatch surfaces as ArgumentException and
                // returns false.
                element.SetValue(runtimeProperty, System.Enum.ToObject(runtimeProperty.PropertyType, (int)setting));
                return true;
            }
            catch (System.ArgumentException)
            {
                return false;
            }
        }

        private static void Announce(UIElement element, string announcedText)
        {
            Announced?.Invoke(null, new LiveRegionAnnouncedEventArgs(element, GetLiveSetting(element), announcedText));

            var runtimeEvent = RuntimeLiveRegionChangedEvent;
            // Skips creating a peer when no automation client is listening for the event.
            if (!runtimeEvent.HasValue || !AutomationPeer.ListenerExists(runtimeEvent.Value))
            {
                return;
            }

            // Reuses the element's existing peer or creates one. Creation can yield null, hence
            // the null-conditional call.
            var peer = UIElementAutomationPeer.FromElement(element) ?? UIElementAutomationPeer.CreatePeerForElement(element);
            peer?.RaiseAutomationEvent(runtimeEvent.Value);
        }

        private static DependencyProperty? ResolveRuntimeLiveSettingProperty()
        {
            // Looked up by reflection, so the code runs unchanged on runtimes where the field does
            // not exist.
            var field = typeof(System.Windows.Automation.AutomationProperties)
                .GetField("LiveSettingProperty", System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Static);
            return field?.GetValue(null) as DependencyProperty;
        }

        private static AutomationEvents? ResolveRuntimeLiveRegionChangedEvent()
        {
            // Parsing by name gives null when the runtime's AutomationEvents has no such member.
            return System.Enum.TryParse("LiveRegionChanged", out AutomationEvents automationEvent)
                && System.Enum.IsDefined(typeof(AutomationEvents), automationEvent)
                    ? automationEvent
                    : null;
        }
    }

    /// <summary>
    /// Carries the element, its LiveSetting at announcement time and the exact text announced.
    /// </summary>
    internal sealed class LiveRegionAnnouncedEventArgs : System.EventArgs
    {
        public LiveRegionAnnouncedEventArgs(UIElement element, LiveRegionSetting setting, string text)
        {
            Element = element;
            Setting = setting;
            Text = text;
        }

        public UIElement Element { get; }
        public LiveRegionSetting Setting { get; }
        public string Text { get; }
    }
}
