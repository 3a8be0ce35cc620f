' Enumerates the settings tabs, General through About, in declared order.
Namespace ObmeRen
Friend Enum SettingTab
    General
    Updates
    ConfigMgr_Apps
    Intune_Apps
    Intune_Updates
    Sync_Schedule
    Alerts
    Advanced
    About
End Enum
End Namespace
