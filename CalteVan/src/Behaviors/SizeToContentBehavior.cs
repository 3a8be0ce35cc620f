using Microsoft.Xaml.Behaviors;
using System.Windows;
using System.Windows.Threading;

namespace CalteVan.Behaviors
{
    public class SizeToContentBehavior : Behavior<Window>
    {
        public double MaxAutoHeight { get; set; } = 1000.0; // Your custom max height

        protected override void OnAttached()
        {
            base.OnAttached();
            // Apply auto height behavior
            AssociatedObject.SizeToContent = 
                SizeToContent.Height;
            // The cap limits how tall auto-sizing can grow the window while it fits its content.
            AssociatedObject.MaxHeight = MaxAutoHeight;
            AssociatedObject.Loaded += (s, e) =>
            {
                // Deferred to ApplicationIdle so layout has finished and the fitted height is
                // already applied before sizing switches to Manual.
                AssociatedObject.Dispatcher.BeginInvoke(new System.Action(() =>
                {
                    // Lock height once content has been laid out, so the user can resize
                    // the window afterwards.
                    AssociatedObject.SizeToContent = 
                    SizeToContent.Manual;
                    // Removing the cap lets the user resize the window taller than the auto-size
                    // limit.
                    AssociatedObject.MaxHeight = double.PositiveInfinity;
                }), DispatcherPriority.ApplicationIdle);
            };
        }
    }
}
