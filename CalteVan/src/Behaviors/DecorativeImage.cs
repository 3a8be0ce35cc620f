using System.Windows;
using System.Windows.Automation.Peers;
using System.Windows.Controls;

namespace CalteVan.Behaviors
{
    /// <summary>
    /// An <see cref="Image"/> that is screen-reader-inert by default: while
    /// <see cref="Decorative.IsDecorativeProperty"/> is true (its default here) no automation
    /// peer is created, so the image contributes nothing to the automation tree.
    /// </summary>
    public class DecorativeImage : Image
    {
        static DecorativeImage()
        {
            // Only this type's default changes; other elements keep false unless set explicitly.
            Decorative.IsDecorativeProperty.OverrideMetadata(
                typeof(DecorativeImage),
                new FrameworkPropertyMetadata(true));
        }

        protected override AutomationPeer OnCreateAutomationPeer()
        {
            if (Decorative.GetIsDecorative(this))
            {
                // A null peer keeps the image out of the automation tree; setting IsDecorative to
                // false restores the normal Image peer.
                return null;
            }

            return base.OnCreateAutomationPeer();
        }
    }
}
