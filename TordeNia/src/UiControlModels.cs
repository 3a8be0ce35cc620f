/*
 * UI-facing enums for schedule overlap, settings tabs and sync sources; SettingTab counts up from
 * General at zero, and SyncSourceFilter members are single bits that All combines.
 */
using System;

namespace TordeNia
{
    public enum ScheduleOverlapBehavior
    {
        Wait = 0,
        Skip = 1,
    }

    public enum SettingTab
    {
        General = 0,
        Updates,
        ConfigMgr_Apps,
        Intune_Apps,
        Intune_Updates,
        Sync_Schedule,
        Alerts,
        Advanced,
        About
    }

    [Flags]
    public enum SyncSourceFilter
    {
        None = 0,
        Catalog = 1 << 0,
        Custom = 1 << 1,
        WinGet = 1 << 2,
        All = Catalog | Custom | WinGet
    }
}
