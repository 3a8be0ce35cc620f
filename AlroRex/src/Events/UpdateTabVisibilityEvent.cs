/*
 * Pairs a main-form tab with a visibility flag; the constructor sets both, and both stay settable
 * afterwards.
 */
using static PelbeFen.Enums;

namespace AlroRex.Events
{
    public class UpdateTabVisibilityEvent
    {
        public UpdateTabVisibilityEvent(MainFormTab tab, bool isVisible)
        {
            Tab = tab;
            IsVisible = isVisible;
        }

        public MainFormTab Tab { get; set; }
        
        public bool IsVisible { get; set; }
    }
}
