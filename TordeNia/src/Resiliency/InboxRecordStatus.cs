/*
 * Enumerates the inbox record states, each pinned to an explicit integer value.
 */
namespace TordeNia.Resiliency
{
    public enum InboxRecordStatus
    {
        Pending = 0,
        Processing = 1,
        Completed = 2,
        Failed = 3,
        DeadLettered = 4
    }
}
