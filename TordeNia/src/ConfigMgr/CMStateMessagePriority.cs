/*
 * State message priorities where a smaller code means higher urgency, from 0 to 10.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMStateMessagePriority
    {
        URGENT = 0,
        HIGH = 1,
        NORMAL = 5,
        LOW = 10
    }
}
