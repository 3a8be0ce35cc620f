/*
 * Two codes used for content and application cleanup: the reason an item was resolved and the
 * remediation action, each explicitly numbered with zero meaning unknown or none.
 */
namespace TordeNia.ConfigMgr
{
    public enum RemediationAction
    {
        None = 0,
        DeleteContent = 1,
        DeleteApp = 2,
        DeleteAppAndContent = 3,
        MoveContent = 4,
        Investigate = 5,
        RestoreContent = 6
    }

    public enum ResolveReason
    {
        Unknown = 0,
        Valid = 1,
        OrphanedContent = 2,
        OrphanedApp = 3,
        Movable = 4,
        Duplicate = 5,
        VersionMatch = 6,
        OutsideRetentionRange = 7
    }
}
