/*
 * Global condition scopes, numbered implicitly from zero starting at Device.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMGLobalConditionType
    {
        Device,
        User,
        Custom
    }
}
