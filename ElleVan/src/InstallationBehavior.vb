''' <summary>
''' How a ConfigMgr application made by SccmHelper installs (SmsApplication.InstallationBehavior), with the members
''' that its callers name.
''' </summary>
Public Enum InstallationBehavior
    PerUser
    InstallForSystem
    TaskSequencesOnly
End Enum
