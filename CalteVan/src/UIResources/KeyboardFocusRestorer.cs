using System.Windows;
using System.Windows.Input;

namespace CalteVan.UIResources
{
    /// <summary>Whether an element can take keyboard focus back.</summary>
    public static class KeyboardFocusRestorer
    {
        /// <summary>A focusable, enabled element, and for a UI element also a visible one.</summary>
        public static bool CanTakeFocus(IInputElement element) => element switch
        {
            UIElement uiElement => uiElement.Focusable && uiElement.IsEnabled && uiElement.IsVisible,
            ContentElement contentElement => contentElement.Focusable && contentElement.IsEnabled,
            _ => false
        };
    }
}
