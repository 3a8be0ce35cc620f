/*
 * Severity levels from 1 to 5; zero, the type's default, names no member.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMNoncomplianceSeverity
    {
        None = 1,
        Informational = 2,
        Warning = 3,
        Critical = 4,
        CriticalWithEvent = 5
    }
}
