' Holds the program's core settings as a serializable model: constants for a registry key and
' default service URLs, and private fields whose initializers give each setting its starting value
' for scheduling, logging, proxy and SMTP email. Both constructors pass a file path, a filter list
' and a flag about Intune app secret decryption to Load. Field initializers run before the
' constructor body, so Load always acts on an object that already holds these defaults.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports System.Xml.Serialization
Imports TallaLin.Implementations
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports TordeNia.ConfigMgr
Imports TordeNia.Intune

<Serializable>
Partial Public Class CoreSettings
    Inherits Model(Of LanviNor.CoreSettings)
#Region " Declarations "

    '##########################################################################################################################################
    '#  Declares variables and constants that will be used throughout the class to scope visibility.
    '##########################################################################################################################################

    Public Const CONFIGMGR_APP_FOLDER_NAME As String = "Applications"

    ''' <summary>
    ''' The registry key that will store various variables.
    ''' </summary>
    ''' <remarks></remarks>
    Public Const REGISTRY_BASE_KEY As String = "SOFTWARE\RallaTix Publishing Service"

    ''' <summary>
    ''' Private, so only this class reads this .NET Framework 4 setup registry path.
    ''' </summary>
    Private Const DOTNET_BASE_KEY As String = "SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full"

    Public Const DEFAULT_TIMESTAMP_URL As String = "http://timestamp.digicert.com"

    Public Const DEFAULT_INTUNE_BASE_URL As String = "https://graph.microsoft.com/beta"

    Public Const DEFAULT_INTUNE_AUTH_URL As String = "https://graph.microsoft.com"

    Public Const DEFAULT_CLOUD_URL As String = "https://portal.rallatix.com"

    Public Const DEFAULT_AAD_CLIENTID As String = "YOUR_AAD_CLIENT_ID"

    ''' <summary>
    ''' Read-only, so every SyncLock on it within one instance targets the same object.
    ''' </summary>
    Private ReadOnly _settingSaveLocker As New Object()

    Private _timestampServerUrlRestored As Boolean = False

    ''' <summary>
    ''' Defaults such as a daily schedule, a 4-hour interval and Monday stay in effect for any value
    ''' Load leaves unset.
    ''' </summary>
    Private _ScheduleMethod As SyncScheduleType = SyncScheduleType.Daily
    Private _HourlyInterval As Integer = 4
    Private _ScheduleDay As DayOfWeek = DayOfWeek.Monday
    Private _ScheduleDate As Integer = 1
    Private _ScheduleRank As Integer = 1
    Private _offsetDay As Integer = 0
    Private _useTrialCatalog As Boolean = False
    ''' <summary>
    ''' Logging starts at Information severity, with limits of 3 for size and 5 for count.
    ''' </summary>
    Private _minimumSeverity As Logger.Severity = Logger.Severity.Information
    Private _logMaxSize As Integer = 3
    Private _logMaxCount As Integer = 5
    Private _TotalCatalogCVECount As Integer
    Private _TotalCVECount As Integer
    Private _TotalWsusCVECount As Integer
    Private _smsSiteId As String
    ''' <summary>
    ''' Proxy starts disabled with port 8080 preset, and its strings start empty rather than
    ''' Nothing.
    ''' </summary>
    Private _proxyMethod As ProxyMethods = ProxyMethods.NoProxy
    Private _proxyUrl As String = String.Empty
    Private _proxyPort As Integer = 8080
    Private _proxyLogin As String = String.Empty
    Private _proxyPassword As String = String.Empty
    ''' <summary>
    ''' Email reports are off by default, with port 25 and TLS off.
    ''' </summary>
    Private _sendEmailReport As Boolean = False
    Private _smtpSender As String = String.Empty
    Private _smtpRecipients As String = String.Empty
    Private _smtpCCRecipients As String = String.Empty
    Private _smtpServer As String = String.Empty
    Private _smtpPort As Integer = 25
    Private _smtpUseTLS As Boolean = False
    Private _smtpLogin As String = String.Empty
    Private _smtpPassword As String = String.Empty

    ''' <summary>
    ''' Shared, so one value of this flag covers every CoreSettings instance in the process.
    ''' </summary>
    Private Shared _loadingBackupSettings As Boolean = False
#End Region ' Declarations

#Region " Methods "

    ''' <summary>
    ''' Logs the path, then loads with an empty filter and False, so decryption is not skipped.
    ''' </summary>
    Public Sub New(fullPath As String)
        Logger.Write($"Initializing settings from file: {fullPath}", Logger.Severity.Information)
        Load(fullPath, New List(Of String), False)
    End Sub

    ''' <summary>
    ''' Hands the caller's filter and flag straight to Load, without logging.
    ''' </summary>
    Public Sub New(fullPath As String, filter As List(Of String), skipIntuneAppSecretDecryption As Boolean)
        Load(fullPath, filter, skipIntuneAppSecretDecryption)
    End Sub


#End Region ' Methods

End Class
