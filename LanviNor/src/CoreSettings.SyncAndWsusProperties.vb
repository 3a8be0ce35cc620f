' Holds the sync-schedule, timestamping, logging, WSUS cleanup, CVE import and ConfigMgr scan
' settings of CoreSettings, plus the two constructors that create them. The parameterless
' constructor gives in-memory defaults with Debug logging and one empty Intune tenant. The keyed
' constructor swaps in a key-based crypto provider, then loads from a file or, when none exists,
' writes a default one, and only then applies any thumbprint or SMS provider overrides. Most
' setters clamp numbers or drop undefined enum values, so stored values stay in range whatever a
' caller or loader passes. SelectiveSync is recomputed on every read from the PublishNow flags of
' the two application lists.
Imports System.IO
Imports TallaLin.Implementations
Imports TallaLin.Interfaces
Imports PelbeFen.Enums
Imports VellaRix
Imports VellaRix.Logger
Imports TordeNia

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

    ''' <summary>
    ''' Each settings object gets its own registry provider, which also backs the default crypto
    ''' provider on the next field.
    ''' </summary>
    Private ReadOnly _velverenRegistryProvider As IRegistry = New VelverenServiceRegistry

    ''' <summary>
    ''' Field initializers run before either constructor body, so this registry-based provider is in
    ''' place unless the keyed constructor replaces it.
    ''' </summary>
    Private ReadOnly _cryptoProvider As ICrypto = New Crypto(_velverenRegistryProvider)

    ''' <summary>
    ''' Builds settings without touching disk: no path is set and nothing is loaded or saved.
    ''' </summary>
    Public Sub New()
        Me.MinimumSeverity = Severity.Debug
        Me.IntuneTenants.Add(New TordeNia.Intune.Tenant)
    End Sub

    ''' <summary>
    ''' Loads settings from fullPath, creating and saving a default file if it is missing, using a
    ''' crypto provider built from the three keys. The optional overrides apply only when not
    ''' Nothing, so an empty string still overrides.
    ''' </summary>
    Public Sub New(
              fullPath As String,
              privateKey As String,
              saltKey As String,
              ivKey As String,
              Optional intuneCodeSigningThumbprint As String = Nothing,
              Optional smsProvider As String = Nothing
    )
        Logger.Write($"Initializing settings from file: {fullPath}")

        ' Replacing the ReadOnly field here is allowed inside a constructor. It happens before
        ' Load, so the keyed provider is the one in place while the file is read or written.
        Me._cryptoProvider = New Crypto(privateKey, saltKey, ivKey)

        ' An empty filter and False for skipIntuneAppSecretDecryption are passed.
        Load(fullPath, New List(Of String), False)

        ' The override runs after Load, so it wins over the thumbprint read from the file and
        ' reaches every tenant, including the one added for a missing file. In that case Save has
        ' already run, so the saved file does not hold the override.
        If Not intuneCodeSigningThumbprint Is Nothing Then
            For Each tenant In IntuneTenants
                tenant.PublishingSettings.CodeSigningCertificateThumbprint = intuneCodeSigningThumbprint
            Next
        End If

        If Not smsProvider Is Nothing Then
            Me.SmsProviderName = smsProvider
        End If
    End Sub

    ''' <summary>
    ''' SettingsPath is assigned first so that both LoadSettings and Save see the target path.
    ''' </summary>
    Private Sub Load(fullPath As String, filter As List(Of String), skipIntuneAppSecretDecryption As Boolean)
        Me.SettingsPath = fullPath

        If File.Exists(fullPath) Then
            Me.LoadSettings(filter, skipIntuneAppSecretDecryption)
        Else
            Logger.Write(My.Resources.Warning_NoSettingsFile, Severity.Warning)
            ' A missing file still picks up registry-disabled features and gets one default tenant
            ' before the defaults are saved.
            ReadRegistryDisabledFeatures()
            Me.IntuneTenants.Add(New TordeNia.Intune.Tenant)

            Me.Save()
        End If
    End Sub

    Public Shared ReadOnly Property DefaultSettingsFilename() As String = "Settings.xml"
    Public Property SettingsPath As String = String.Empty
    Private Property ProductSplitted As Boolean = False

    ''' <summary>
    ''' Maps each product type to the Product names whose PublishNow is True. For example, if
    ''' UpdatableApplications holds A (PublishNow True) and B (False), WsusUpdate maps to a list
    ''' with only A. A new dictionary and new lists are built on each read, so changing them leaves
    ''' the settings untouched.
    ''' </summary>
    Public ReadOnly Property SelectiveSync As Dictionary(Of ProductType, List(Of String))
        Get
            Return New Dictionary(Of ProductType, List(Of String)) From {
                {
                    ProductType.WsusUpdate,
                    If((From product In Me.UpdatableApplications Where product.PublishNow Select product.Product).ToList(), New List(Of String))
                },
                {
                    ProductType.ConfigMgrApp,
                    If((From product In Me.InstallableApplications Where product.PublishNow Select product.Product).ToList(), New List(Of String))
                }
            }
        End Get
    End Property
    Public Property LastSyncSheduleState As String = String.Empty
    Public Property ScheduleMethod As SyncScheduleType
        Get
            Return _ScheduleMethod
        End Get
        Set(value As SyncScheduleType)
            ' Undefined enum values are ignored and the previous method is kept.
            If [Enum].IsDefined(GetType(SyncScheduleType), value) Then
                _ScheduleMethod = value
            End If
        End Set
    End Property

    Public Property HourlyInterval As Integer
        Get
            Return _HourlyInterval
        End Get
        Set(value As Integer)
            ' Clamped to 4 through 23: 2 becomes 4 and 30 becomes 23.
            _HourlyInterval = Math.Min(Math.Max(value, 4), 23)
        End Set
    End Property

    ''' <summary>
    ''' Only the time of day carries meaning here; the default is 19:00 on the first day of year 1.
    ''' </summary>
    Private _ScheduleTime As Date = New DateTime(1, 1, 1, 19, 0, 0, 0)
    Public Property ScheduleTime As Date
        Get
            Return _ScheduleTime
        End Get
        Set(value As Date)
            ' Date.MinValue, which is what an unset Date holds, is ignored so the current time is
            ' kept.
            If value <> Date.MinValue Then
                _ScheduleTime = value
            End If
        End Set
    End Property

    Public Property ScheduleDay As DayOfWeek
        Get
            Return _ScheduleDay
        End Get
        Set(value As DayOfWeek)
            ' Values outside Sunday to Saturday are ignored.
            If [Enum].IsDefined(GetType(DayOfWeek), value) Then
                _ScheduleDay = value
            End If
        End Set
    End Property

    Public Property ScheduleDate As Integer
        Get
            Return _ScheduleDate
        End Get
        Set(value As Integer)
            ' Clamped to 1 through 31, so 0 becomes 1 and 40 becomes 31. No check is made against
            ' the length of a given month.
            _ScheduleDate = Math.Min(Math.Max(value, 1), 31)
        End Set
    End Property

    Public Property ScheduleRank As Integer
        Get
            Return _ScheduleRank
        End Get
        Set(value As Integer)
            ' Clamped to 0 through 3: -1 becomes 0 and 5 becomes 3.
            _ScheduleRank = Math.Min(Math.Max(value, 0), 3)
        End Set
    End Property

    Private _AddOffsetDay As Boolean = False
    Public Property AddOffsetDay As Boolean
        Get
            Return _AddOffsetDay
        End Get
        Set(value As Boolean)
            _AddOffsetDay = value
        End Set
    End Property

    Public Property OffsetDay As Integer
        Get
            Return _offsetDay
        End Get
        Set(value As Integer)
            ' Clamped to 0 through 6: 9 becomes 6.
            _offsetDay = Math.Min(Math.Max(value, 0), 6)
        End Set
    End Property

    Private _LaunchConfigManagerSupSync As Boolean = False
    Public Property LaunchConfigManagerSupSync As Boolean
        Get
            Return _LaunchConfigManagerSupSync
        End Get
        Set(value As Boolean)
            _LaunchConfigManagerSupSync = value
        End Set
    End Property

    Public Property UseTrialCatalog As Boolean
        Get
            Return _useTrialCatalog
        End Get
        Set(value As Boolean)
            _useTrialCatalog = value
        End Set
    End Property
    Public Property LicenseKey As String = String.Empty
    Public Property UseSequentialMethod As Boolean = False
    Public Property UseDefaultTimestampServer As Boolean = True
    Public Property EnforceTimestamping As Boolean = False
    Public Property TimestampServerUrl As String = String.Empty
    ''' <summary>
    ''' Falls back to DEFAULT_TIMESTAMP_URL when TimestampServerUrl is Nothing or empty, so callers
    ''' always get a URL. The stored value is not changed.
    ''' </summary>
    Public ReadOnly Property TimestampServerUrlOrDefault() As String
        Get
            If String.IsNullOrEmpty(TimestampServerUrl) Then
                Return DEFAULT_TIMESTAMP_URL
            Else
                Return TimestampServerUrl
            End If
        End Get
    End Property


    ''' <summary>
    ''' The parameterless constructor sets Debug, which the setter keeps as is.
    ''' </summary>
    Public Property MinimumSeverity As Severity
        Get
            Dim severityForEvaluation As Severity = Nothing

            ' Only Information and Debug are ever reported. Any other stored value reads back as
            ' Information.
            Select Case _minimumSeverity
                ' The getter repeats the setter's rule, so a value written straight to the backing
                ' field still reads as Information or Debug.
                Case _minimumSeverity.Information, _minimumSeverity.Debug
                    severityForEvaluation = _minimumSeverity

                Case Else
                    severityForEvaluation = _minimumSeverity.Information
            End Select

            Return severityForEvaluation
        End Get
        Set(value As Severity)
            ' Undefined values are ignored and the previous level is kept. Defined levels
            ' other than Information and Debug are stored as Information, for example Warning becomes Information.
            If [Enum].IsDefined(GetType(Severity), value) Then
                Select Case value
                    Case value.Information, value.Debug
                        _minimumSeverity = value

                    Case Else
                        _minimumSeverity = _minimumSeverity.Information
                End Select
            End If
        End Set
    End Property

    Public Property LogMaxSize As Integer
        Get
            Return _logMaxSize
        End Get
        Set(value As Integer)
            ' Clamped to 1 through 10: 0 becomes 1 and 25 becomes 10.
            _logMaxSize = Math.Max(Math.Min(value, 10), 1)
        End Set
    End Property

    Public Property LogMaxCount As Integer
        Get
            Return _logMaxCount
        End Get
        Set(value As Integer)
            ' Clamped to 2 through 10, so 1 becomes 2. The floor here is 2, unlike LogMaxSize.
            _logMaxCount = Math.Max(Math.Min(value, 10), 2)
        End Set
    End Property

    Public Property CveFilePath As String = String.Empty

    ''' <summary>
    ''' key => patch-id
    ''' value => Import Params
    ''' </summary>
    Public ReadOnly Property CveToImport() As Dictionary(Of Guid, CvePatchInfo) = New Dictionary(Of Guid, CvePatchInfo)
    ''' <summary>
    ''' key => velveren productId
    ''' value => Right Click Options
    ''' </summary>
    Public Property DefaultRightClickOptionsForWsus As Dictionary(Of String, RightClickOptions) = New Dictionary(Of String, RightClickOptions)

    ''' <summary>
    ''' These cleanup and publishing flags have no validation; only the default differs, and each
    ''' default is on the backing field.
    ''' </summary>
    Private _DeleteOnlyVELVERENUpdates As Boolean = True
    Public Property DeleteOnlyVELVERENUpdates As Boolean
        Get
            Return _DeleteOnlyVELVERENUpdates
        End Get
        Set(value As Boolean)
            _DeleteOnlyVELVERENUpdates = value
        End Set
    End Property

    Private _DeleteUnneededUpdateFiles As Boolean = False
    Public Property DeleteUnneededUpdateFiles As Boolean
        Get
            Return _DeleteUnneededUpdateFiles
        End Get
        Set(value As Boolean)
            _DeleteUnneededUpdateFiles = value
        End Set
    End Property

    Private _EnableAutomaticCleanup As Boolean = True
    Public Property EnableAutomaticCleanup As Boolean
        Get
            Return _EnableAutomaticCleanup
        End Get
        Set(value As Boolean)
            _EnableAutomaticCleanup = value
        End Set
    End Property

    Private _EnableWsusUpdates As Boolean = True
    Public Property EnableWsusUpdates As Boolean
        Get
            Return _EnableWsusUpdates
        End Get
        Set(value As Boolean)
            _EnableWsusUpdates = value
        End Set
    End Property

    Private _RepublishedUpdatesAppendDatetime As Boolean = True
    Public Property RepublishedUpdatesAppendDatetime As Boolean
        Get
            Return _RepublishedUpdatesAppendDatetime
        End Get
        Set(value As Boolean)
            _RepublishedUpdatesAppendDatetime = value
        End Set
    End Property

    ''' <summary>
    ''' The three CVE counters store any integer, negative values included.
    ''' </summary>
    Public Property TotalCatalogCVECount As Integer
        Get
            Return _TotalCatalogCVECount
        End Get
        Set(value As Integer)
            _TotalCatalogCVECount = value
        End Set
    End Property

    Public Property TotalCVECount As Integer
        Get
            Return _TotalCVECount
        End Get
        Set(value As Integer)
            _TotalCVECount = value
        End Set
    End Property

    Private _UnknownCVEs As List(Of String) = New List(Of String)
    ''' <summary>
    ''' The getter returns the stored list itself, so adding to it changes the settings. The setter
    ''' accepts any list, Nothing included.
    ''' </summary>
    Public Property UnknownCVEs As List(Of String)
        Get
            Return _UnknownCVEs
        End Get
        Set(value As List(Of String))
            _UnknownCVEs = value
        End Set
    End Property

    Public Property TotalWsusCVECount As Integer
        Get
            Return _TotalWsusCVECount
        End Get
        Set(value As Integer)
            _TotalWsusCVECount = value
        End Set
    End Property

    Private _UpdatableApplications As List(Of SearchPattern) = New List(Of SearchPattern)
    ''' <summary>
    ''' Read-only reference to a mutable list: entries are edited in place, and SelectiveSync reads
    ''' their PublishNow flags.
    ''' </summary>
    Public ReadOnly Property UpdatableApplications As List(Of SearchPattern)
        Get
            Return _UpdatableApplications
        End Get
    End Property

    Private _CustomUpdatableApplications As List(Of SearchPattern) = New List(Of SearchPattern)
    Public ReadOnly Property CustomUpdatableApplications As List(Of SearchPattern)
        Get
            Return _CustomUpdatableApplications
        End Get
    End Property

    ''' <summary>
    ''' ConfigMgr scan connection settings are plain stored strings with no checks. The password is
    ''' held as given.
    ''' </summary>
    Private _ScanSccmConnectionMethod As ScanSccmAuthMethod = ScanSccmAuthMethod.CurrentUser
    Public Property ScanSccmConnectionMethod As ScanSccmAuthMethod
        Get
            Return _ScanSccmConnectionMethod
        End Get
        Set(value As ScanSccmAuthMethod)
            _ScanSccmConnectionMethod = value
        End Set
    End Property

    Private _ScanSccmDatabaseName As String = String.Empty
    Public Property ScanSccmDatabaseName As String
        Get
            Return _ScanSccmDatabaseName
        End Get
        Set(value As String)
            _ScanSccmDatabaseName = value
        End Set
    End Property

    Private _ScanSccmPassword As String = String.Empty
    Public Property ScanSccmPassword As String
        Get
            Return _ScanSccmPassword
        End Get
        Set(value As String)
            _ScanSccmPassword = value
        End Set
    End Property

    Private _ScanSccmServerName As String = String.Empty
    Public Property ScanSccmServerName As String
        Get
            Return _ScanSccmServerName
        End Get
        Set(value As String)
            _ScanSccmServerName = value
        End Set
    End Property

    Private _ScanSccmUsername As String = String.Empty
    Public Property ScanSccmUsername As String
        Get
            Return _ScanSccmUsername
        End Get
        Set(value As String)
            _ScanSccmUsername = value
        End Set
    End Property

    Private _AutoEnrollUpdatesBasedOnSCCM As Boolean = False
    Public Property AutoEnrollUpdatesBasedOnSCCM As Boolean
        Get
            Return _AutoEnrollUpdatesBasedOnSCCM
        End Get
        Set(value As Boolean)
            _AutoEnrollUpdatesBasedOnSCCM = value
        End Set
    End Property

    Private _AutoEnrollApplicationsBasedOnSCCM As Boolean = False
    Public Property AutoEnrollApplicationsBasedOnSCCM As Boolean
        Get
            Return _AutoEnrollApplicationsBasedOnSCCM
        End Get
        Set(value As Boolean)
            _AutoEnrollApplicationsBasedOnSCCM = value
        End Set
    End Property

    ''' <summary>
    ''' Unlike the schedule and log numbers, the threshold is not clamped; any integer is kept, with
    ''' a default of 1.
    ''' </summary>
    Private _AutoEnrollUpdatesThreshold As Integer = 1
    Public Property AutoEnrollUpdatesThreshold As Integer
        Get
            Return _AutoEnrollUpdatesThreshold
        End Get
        Set(value As Integer)
            _AutoEnrollUpdatesThreshold = value
        End Set
    End Property

End Class
