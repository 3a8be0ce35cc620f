/*
 * Wraps one boolean, passed to the constructor, saying whether pending changes exist.
 */
namespace AlroRex.Events
{
    public class HasPendingChangesEvent
    {
        public bool HasPendingChanges { get; set; }

        public HasPendingChangesEvent(bool hasPendingChanges)
        {
            HasPendingChanges = hasPendingChanges;
        }
    }
}
