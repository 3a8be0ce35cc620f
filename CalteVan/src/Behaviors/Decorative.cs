/*
 * Defines a bool attached property with null-checked accessors; the property only carries the
 * flag, and any effect comes from the types that read it.
 */
using System;
using System.Windows;

namespace CalteVan.Behaviors
{
    /// <summary>
    /// Attached property marking an element as decorative, i.e. screen-reader-inert.
    /// The default is false; <see cref="DecorativeImage"/> overrides it to true.
    /// </summary>
    public static class Decorative
    {
        public static readonly DependencyProperty IsDecorativeProperty =
            DependencyProperty.RegisterAttached(
                "IsDecorative",
                typeof(bool),
                typeof(Decorative),
                new FrameworkPropertyMetadata(false));

        public static bool GetIsDecorative(DependencyObject element)
        {
            // Both accessors reject a null element with ArgumentNullException instead of failing
            // inside GetValue or SetValue.
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            return (bool)element.GetValue(IsDecorativeProperty);
        }

        public static void SetIsDecorative(DependencyObject element, bool value)
        {
            if (element == null)
            {
                throw new ArgumentNullException(nameof(element));
            }

            element.SetValue(IsDecorativeProperty, value);
        }
    }
}
