' Holds the configuration values of CoreSettings as properties grouped by area, and reloads them
' from the settings XML file. Most properties are plain auto-properties, but a few setters
' normalize or reject input, and the shared ConfigApiPort and KeyProvider read and write the
' registry through RegistryHelper instead of the file. Reload checks that the file exists and
' calls LoadSettings. LoadSettings waits for the file to be unlocked, parses it, and passes the
' document and an element-name filter to ProcessCoreSettingsXml. It then runs the registry read
' and write steps.
Imports System.Collections.Generic
Imports System.IO
Imports System.Linq
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Xml.Linq
Imports TallaLin.Implementations
Imports PelbeFen.Enums
Imports CylaTra
Imports VellaRix
Imports TordeNia
Imports TordeNia.ConfigMgr
Imports TordeNia.Intune
Imports EvriTix

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

    ' Registry constants

    ' Properties : General
    Public Property AutoEnrollApplicationsThreshold As Integer
    Public Property AutoEnrollUnderThresholdAsMetadataOnly As Boolean
    Public Property DeviceCollection As String
    Public Property AllowAppTaskSequence As Boolean
    ''' <summary>
    ''' Both dictionaries start empty rather than Nothing, so entries can be added straight after
    ''' construction; a caller can still assign a different dictionary through the setter.
    ''' </summary>
    Public Property DefaultRightClickOptionsForSccm As Dictionary(Of String, RightClickOptions) = New Dictionary(Of String, RightClickOptions)
    Public Property DefaultRightClickOptionsForCustomSccm As Dictionary(Of String, RightClickOptions) = New Dictionary(Of String, RightClickOptions)
    Public Property DelayAppUpgrade As Integer
    Public Property RemoveAdminCategoriesFromRetainedApps As Boolean
    Public Property RemoveAppVersion As Boolean
    Public Property EnableSccmApplications As Boolean
    Public Property AllowDPFromSiteDefaultBoundary As Boolean

    ' Properties : SCCM
    Public Property SmsImpersonation As Boolean
    Public Property DistributeToAllDPs As Boolean
    ''' <summary>
    ''' The list reference is read-only and created with the object, so outside code can only change
    ''' its contents, never replace or null it.
    ''' </summary>
    Public ReadOnly Property DpGroupList As List(Of SmsDistributionPointGroup) = New List(Of SmsDistributionPointGroup)
    Public ReadOnly Property InstallableApplications As List(Of SearchPattern) = New List(Of SearchPattern)
    Public ReadOnly Property CustomInstallableApplications As List(Of SearchPattern) = New List(Of SearchPattern)
    Public Property PackageSourceFolder As String
    Public Property PackageUpdateOption As PackageUpdateOptions
    Public Property SignDetectionScripts As Boolean
    Public Property SmsLogin As String
    Public Property SmsPassword As String
    Public Property SmsProviderName As String
    Public Property SmsSiteId As String
        Get
            Return _smsSiteId
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing between those two
            ' skips the update, and assigning the current value never calls EncryptPassword again.
            If _smsSiteId <> value Then
                _smsSiteId = value
                ' SmsSiteIdEncrypted is recomputed only through this setter; assigning
                ' SmsSiteIdEncrypted directly leaves SmsSiteId unchanged, so the two can differ.
                Me.SmsSiteIdEncrypted = EncryptPassword(_smsSiteId)
            End If
        End Set
    End Property
    Public Property SmsSiteIdEncrypted As String
    Public Property SmsBillingCollectionId As String
    Public Property ConsoleFolderPath As String
    Public Property MoveApplications As Boolean
    Public Property EnableAppRetention As Boolean
    Public Property AppRetentionRange As Integer
    Public Property AppRetentionDeleteDeployments As Boolean

    ' Properties : Intune
    Public Property EncryptionKey As String
    Public Property InitializationVector As String
    Public ReadOnly Property IntuneTenants As List(Of Tenant) = New List(Of Tenant)
    Public Property RetainIntuneEncryptionInfo As Boolean
    Public Property GraphItemsPerPage As Integer

    ' Properties : Proxy
    Public Property ProxyMethod As ProxyMethods
        Get
            Return _proxyMethod
        End Get

        Set(value As ProxyMethods)
            ' A value not named in ProxyMethods, such as an out-of-range integer cast to the enum,
            ' is ignored and the previous value is kept without any error.
            If [Enum].IsDefined(GetType(ProxyMethods), value) Then
                _proxyMethod = value
            End If
        End Set
    End Property
    Public Property ProxyUrl As String
        Get
            Return _proxyUrl
        End Get
        Set(value As String)
            _proxyUrl = value
        End Set
    End Property
    Public Property ProxyPort As Integer
        Get
            Return _proxyPort
        End Get
        Set(value As Integer)
            ' Clamps into the valid TCP port range: -5 becomes 0, 70000 becomes 65535, and 8080 is
            ' kept.
            _proxyPort = Math.Min(Math.Max(0, value), 65535)
        End Set
    End Property
    Public Property ProxyLogin As String
        Get
            Return _proxyLogin
        End Get
        Set(value As String)
            _proxyLogin = value
        End Set
    End Property
    Public Property ProxyPassword As String
        Get
            Return _proxyPassword
        End Get
        Set(value As String)
            _proxyPassword = value
        End Set
    End Property

    ' Properties : Mail
    Public Property AdditionalEmailBodyText As String

    Public Property EmailSubject As String



    Public Property SendEmailReport As Boolean
        Get
            Return _sendEmailReport
        End Get


        Set(value As Boolean)
            _sendEmailReport = value
        End Set
    End Property
    Public Property SmtpSender As String
        Get
            Return _smtpSender
        End Get
        Set(value As String)
            _smtpSender = value
        End Set
    End Property
    Public Property SmtpRecipients As String
        Get
            Return _smtpRecipients
        End Get
        Set(value As String)
            _smtpRecipients = value
        End Set
    End Property
    Public Property SmtpCCRecipients As String
        Get
            Return _smtpCCRecipients
        End Get
        Set(value As String)
            _smtpCCRecipients = value
        End Set
    End Property
    Public Property SmtpServer As String
        Get
            Return _smtpServer
        End Get
        Set(value As String)
            _smtpServer = value
        End Set
    End Property
    Public Property SmtpPort As Integer
        Get
            Return _smtpPort
        End Get
        Set(value As Integer)
            ' Unlike ProxyPort, any integer is stored here as given.
            _smtpPort = value
        End Set
    End Property
    Public Property SmtpUseTLS As Boolean
        Get
            Return _smtpUseTLS
        End Get
        Set(value As Boolean)
            _smtpUseTLS = value
        End Set
    End Property
    Public Property SmtpAuthMethod As SmtpAuthenticationMethod
    Public Property SmtpLogin As String
        Get
            Return _smtpLogin
        End Get
        Set(value As String)
            _smtpLogin = value
        End Set
    End Property
    Public Property SmtpPassword As String
        Get
            Return _smtpPassword
        End Get
        Set(value As String)
            _smtpPassword = value
        End Set
    End Property

    ' Properties : Notifications
    Public Property NoEmailForManualSync As Boolean
    Public Property MessagingTarget As PelbeFen.Enums.MessagingSystem
    Public Property WebhookNotifications As Boolean
    ''' <summary>
    ''' Starts as an empty list, but the public setter allows it to be replaced, including with
    ''' Nothing.
    ''' </summary>
    Public Property NotificationWebhooks As List(Of NotificationWebhook) = New List(Of NotificationWebhook)

    ' Properties : Path
    Public Property CompanyLogoImagePath As String
    Public Property OrganizationName As String
    Public Property PublishingHistoryCsvFileLocation As String
    Public Property DeleteLocalContentFile As Boolean
    Public Property DisableSelfUpdate As Boolean
    Public Property DisableSccmFeature As Boolean
    Public Property DisableWsusFeature As Boolean
    Public Property LocalContentRepository As String
    Public Property ScriptrunnerLogRetentionDays As Integer
    Public Property SettingsBackupFolder As String
    Public Property ShowUpdates As Boolean

    ' Properties : SQL
    Public Property SqlLogin As String
    Public Property SqlPassword As String
    Public Property TemporaryFolderLocation As String
    Public Property UseLocalContentRepositoryAsPrimarySource As Boolean

    ' Global properties
    Public Property UseSystemAccount As Boolean
    Public Property LocalSdp As String

    Public Property AllowPreviewBuilds As Boolean

    ' Read/only properties
    Public ReadOnly Property DotNetFrameworkVersion As Integer
        Get
            ' The registry is read on every access, and any exception is turned into 0. A missing
            ' key or a non-numeric Release value therefore reads as 0, not as an error.
            Try
                With New TallaLin.Implementations.Registry(DOTNET_BASE_KEY)
                    Return Int32.Parse(.GetRegistryValueOrDefault("Release", "0"))
                End With
            Catch
                Return 0
            End Try
        End Get
    End Property
    Public Shared Property ConfigApiPort As Integer
        Get
            Dim port As String = RegistryHelper.GetRegistryValue("ConfigApiPort")
            ' A blank or whitespace registry value gives 0, and "8080" gives 8080; a non-numeric
            ' value makes CInt throw, and this getter does not catch it.
            Return CInt(If(String.IsNullOrWhiteSpace(port), 0, port))
        End Get
        Set
            RegistryHelper.SetRegistryValue("ConfigApiPort", Value)
        End Set
    End Property
    Public Property CloudBaseUrl As String
    Public Property CatalogApiBaseUrl As String
    Public Property GeoApiBaseUrl As String
    Public Property SettingsApiBaseUrl As String
    Public Property StorageApiBaseUrl As String
    Public Property UsersApiBaseUrl As String
    Public Property AadClientId As String
    Public Property AadUserImpersonationScope As String
    Public Property CustomerId As String
    Public Property PublicKey1 As String
    Public Property PublicKey2 As String
    Public Shared Property KeyProvider As String
        Get
            ' When the registry has no KeyProvider value, the given provider name is returned; the
            ' registry itself is not updated.
            Return CStr(RegistryHelper.GetRegistryValueOrDefault("KeyProvider", "Microsoft Platform Crypto Provider"))
        End Get
        Set
            RegistryHelper.SetRegistryValue("KeyProvider", Value)
        End Set
    End Property
    Public Property ConnectionName As String
    Public Property CloudApiKey As String

    ' Re-loads the settings file.
    Public Sub Reload(filter As List(Of String))
        ' When the file is missing, the warning is logged and all current property values stay as
        ' they are.
        If File.Exists(SettingsPath) Then
            LoadSettings(filter, False)
        Else
            Logger.Write(My.Resources.Resources.Warning_NoSettingsFile, Logger.Severity.Warning)
        End If
    End Sub

    ' Re-loads the settings file.
    Public Sub Reload()
        ' An empty filter makes SettingShouldProcess accept every element name, so this overload
        ' requests a full load.
        Reload(New List(Of String)())
    End Sub

    ''' <summary>
    ''' Returns True only when the name passes the filter and the root has a child with that exact
    ''' name. The child is handed back through the ByRef settingElement; when the filter rejects the
    ''' name, settingElement is left untouched.
    ''' </summary>
    Private Function SettingShouldProcess(ByRef settingElement As XElement, elementName As String, rootElement As XElement, filter As List(Of String)) As Boolean
        If Not filter.Any() OrElse filter.Contains(elementName) Then
            settingElement = rootElement.Element(elementName)
            Return Not IsNothing(settingElement)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' The Try wraps the whole load, so a lock timeout, unreadable file or malformed XML ends in
    ''' the Catch below and is never seen by the caller. The skip flag is only passed on to
    ''' ProcessCoreSettingsXml; Reload always passes False.
    ''' </summary>
    Private Sub LoadSettings(filter As List(Of String), skipIntuneAppSecretDecryption As Boolean)
        Try
            Dim fileLockTry As Integer = 0
            Dim openFile As Boolean = False
            'Check multiple times if the settings file is locked because multiple instances of the programs write into the configuration file.
            Do
                If CylaTra.FileSystem.IsFileLocked(SettingsPath) Then
                    Logger.Write("The settings file is already opened by another process… Waiting.", Logger.Severity.Warning)
                    fileLockTry += 1
                    ' The wait grows with each locked check: 500 ms, 1000 ms, and so on. After 11
                    ' locked checks (33 seconds in total) the loop ends with openFile still False.
                    Thread.Sleep(fileLockTry * 500)
                Else
                    Logger.Write("The settings file is not opened in another process. Opening.", Logger.Severity.Information)
                    openFile = True
                End If
            Loop Until fileLockTry > 10 OrElse openFile
            ' This exception is caught by the method's own Catch and only logged, so a timeout
            ' leaves the earlier settings in place and CveToImport uncleared.
            If Not openFile Then Throw New IOException("The settings file is already opened by another process.")
            ' Cleared just before parsing, so entries from an earlier load are dropped and do not
            ' pile up when the file is read again.
            CveToImport.Clear()
            Dim settingDoc = XDocument.Load(Me.SettingsPath)
            ProcessCoreSettingsXml(filter, skipIntuneAppSecretDecryption, settingDoc)
            ' These registry steps run only after the XML has been parsed and processed without an
            ' exception; any earlier failure skips them.
            ReadRegistryDisabledFeatures()
            ReadRegistryParseMethod()
            ReadRegistryPublishingHistoryCsvFilePath()
            WriteRegistryPublishingHistoryCsvFilePath()

            'Ensure that the settings have at least an empty intune tenant configured to allow for Config, Application, Packaging and Publishing management
            If (Not IntuneTenants.Any) Then
                IntuneTenants.Add(New Tenant())
            End If
        Catch ex As Exception
            ' Each failure is logged as an error with the settings path and the exception message,
            ' and is not rethrown, so Reload returns normally whether or not the load worked.
            Logger.Write(My.Resources.Resources.Warning_SettingsConstructor & Me.SettingsPath & " : " & ex.Message, Logger.Severity.Errors)
        End Try
    End Sub
End Class
