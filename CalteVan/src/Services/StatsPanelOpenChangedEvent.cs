/*
 * Event payload carrying the new open state of the stats panel.
 */
namespace CalteVan.Services
{
    public class StatsPanelOpenChangedEvent
    {
        public bool IsOpen { get; }

        public StatsPanelOpenChangedEvent(bool isOpen)
        {
            IsOpen = isOpen;
        }
    }
}
