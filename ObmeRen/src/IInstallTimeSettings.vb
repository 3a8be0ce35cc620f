' Contract exposing an assignment's install-time settings, plus read-only setup and
' availability-intent flags.
Imports CyraTia

Namespace ObmeRen
Public Interface IInstallTimeSettings
    Property InstallTimeSettings As mobileAppAssignmentSettingsInstallTimeSettings
    ReadOnly Property IsProperlySetup As Boolean
    ReadOnly Property IsAvailableIntent As Boolean
End Interface
End Namespace
