/*
 * Requirement scopes numbered implicitly from zero, in the same order as CMGLobalConditionType.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMRequirementCategory
    {
        Device,
        User,
        Custom
    }
}
