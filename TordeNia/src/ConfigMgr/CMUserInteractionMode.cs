/*
 * Window modes for a program run, coded 0 through 3 with Normal first.
 */
namespace TordeNia.ConfigMgr
{
    public enum CMUserInteractionMode
    {
        Normal = 0,
        Minimized = 1,
        Maximized = 2,
        Hidden = 3
    }
}
