/*
 * Register adds, at most once per process, a class handler that runs Apply each time any
 * ContextMenu opens. Apply finds the menu's owner and measures how far the transforms between the
 * owner and the top of its visual tree stretch a unit vector on each axis. It then sets that scale
 * as the menu's LayoutTransform, or resets the transform to identity when both axes are near 1.
 */
using System;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;

namespace CalteVan.Behaviors
{
    // A ContextMenu is rendered in its own Popup visual tree, apart from the
    // window that owns its PlacementTarget, so it does not pick up the owner's
    // zoom. A one-time class handler on every ContextMenu's Opened event
    // applies the owner's rendered scale to the menu.
    public static class ContextMenuZoom
    {
        private const double ScaleTolerance = 0.0001;
        private static readonly object SyncRoot = new object();
        private static bool _registered;

        public static void Register()
        {
            lock (SyncRoot)
            {
                // The lock and the flag keep repeated Register calls from adding a second class
                // handler.
                if (_registered) return;
                EventManager.RegisterClassHandler(
                    typeof(ContextMenu),
                    ContextMenu.OpenedEvent,
                    new RoutedEventHandler(OnContextMenuOpened));
                _registered = true;
            }
        }

        private static void OnContextMenuOpened(object sender, RoutedEventArgs e)
        {
            Apply(sender as ContextMenu);
        }

        // Resolves the owner's rendered scale and applies it to the menu.
        // Returns false when the scale could not be resolved; the menu then
        // keeps whatever transform it already had.
        public static bool Apply(ContextMenu contextMenu)
        {
            if (contextMenu == null) return false;

            var owner = ResolveOwner(contextMenu);
            if (owner == null) return false;

            // A menu that carries any transform other than identity or a plain ScaleTransform,
            // such as a rotation, is left untouched, so that transform is never overwritten.
            if (!CanReplaceTransform(contextMenu.LayoutTransform)) return false;

            if (!TryGetRenderedScale(owner, out var scaleX, out var scaleY)) return false;

            ApplyScale(contextMenu, scaleX, scaleY);
            return true;
        }

        private static Visual ResolveOwner(ContextMenu contextMenu)
        {
            if (contextMenu.PlacementTarget is Visual placementTarget)
            {
                return placementTarget;
            }

            // Without a placement target, the logical parent is used instead; a parent that is not
            // a Visual yields null, and Apply then returns false.
            return LogicalTreeHelper.GetParent(contextMenu) as Visual;
        }

        private static bool TryGetRenderedScale(Visual owner, out double scaleX, out double scaleY)
        {
            scaleX = 1.0;
            scaleY = 1.0;

            var rootVisual = FindRootVisual(owner);
            // An owner at the top of its own tree has nothing above it to scale it, so the result
            // is 1 by 1 and counts as success.
            if (rootVisual == null || ReferenceEquals(rootVisual, owner))
            {
                return true;
            }

            try
            {
                var transform = owner.TransformToAncestor(rootVisual);
                var origin = transform.Transform(new Point(0, 0));
                // Mapping the unit vectors and subtracting the mapped origin cancels any
                // translation: under a 1.5 zoom the point (1, 0) lands 1.5 units from the origin,
                // so scaleX is 1.5, while a pure rotation leaves both lengths at 1.
                var xAxis = transform.Transform(new Point(1, 0)) - origin;
                var yAxis = transform.Transform(new Point(0, 1)) - origin;
                scaleX = Normalize(xAxis.Length);
                scaleY = Normalize(yAxis.Length);
            }
            catch (InvalidOperationException)
            {
                return false;
            }

            return true;
        }

        private static Visual FindRootVisual(Visual visual)
        {
            Visual current = visual;
            while (true)
            {
                if (!(VisualTreeHelper.GetParent(current) is Visual parent))
                {
                    return current;
                }

                current = parent;
            }
        }

        private static void ApplyScale(ContextMenu contextMenu, double scaleX, double scaleY)
        {
            if (IsUnscaled(scaleX) && IsUnscaled(scaleY))
            {
                // The transform is reset only when it is not already identity, so an unscaled menu
                // gets no assignment when nothing would change.
                if (!IsIdentity(contextMenu.LayoutTransform))
                {
                    contextMenu.LayoutTransform = Transform.Identity;
                }
                return;
            }

            var scale = new ScaleTransform(scaleX, scaleY);
            scale.Freeze();
            contextMenu.LayoutTransform = scale;
        }

        private static bool CanReplaceTransform(Transform transform)
        {
            return IsIdentity(transform) || transform is ScaleTransform;
        }

        private static bool IsIdentity(Transform transform)
        {
            return transform == null || transform.Value.IsIdentity;
        }

        private static bool IsUnscaled(double scale)
        {
            // Anything within 0.0001 of 1 counts as unscaled, so a scale of 1.00005 resets the
            // menu to identity.
            return Math.Abs(scale - 1.0) < ScaleTolerance;
        }

        private static double Normalize(double scale)
        {
            // A zero, negative, NaN or infinite length, as a collapsed transform produces, becomes
            // 1, so the menu is never scaled to nothing.
            if (double.IsNaN(scale) || double.IsInfinity(scale) || scale <= 0)
            {
                return 1.0;
            }
            return scale;
        }
    }
}
