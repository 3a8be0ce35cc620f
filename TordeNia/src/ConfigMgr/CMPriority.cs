/*
 * Priority codes rising from LOW at zero to HIGH at two.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMPriority
    {
        LOW = 0,
        MEDIUM = 1,
        HIGH = 2
    }
}
