/*
 * Publish destinations as bits; Intune is 0xc, both Intune bits, and All is all four bits.
 */
using System;

namespace TordeNia
{
    [Flags]
    public enum PublishTargets
    {
        None = 0x0,
        Wsus = 0x1,
        ConfigMgr = 0x2,
        IntuneApps = 0x4,
        IntuneUpdates = 0x8,
        Intune = 0xc,
        All = 0x0f,
    }
}
