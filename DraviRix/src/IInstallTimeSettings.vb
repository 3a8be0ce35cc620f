' Contract for a control that edits an assignment's install-time settings.
Imports TordeNia.Intune
Public Interface IInstallTimeSettings
    Property InstallTimeSettings As mobileAppAssignmentSettingsInstallTimeSettings
    ReadOnly Property IsProperlySetup As Boolean
    ReadOnly Property IsAvailableIntent As Boolean
End Interface
