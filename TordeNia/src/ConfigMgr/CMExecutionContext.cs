/*
 * Execution contexts; Any is zero and so the type's default value.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMExecutionContext
    {
        Any = 0,
        User = 1,
        System = 2
    }
}
