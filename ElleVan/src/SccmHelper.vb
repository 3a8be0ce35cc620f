' Connects to a Configuration Manager site through WMI and authors applications in its Software
' Library. The constructor stores the server name and credentials, then SetupConnection gets a
' WqlConnectionManager and a preferred provider machine name, and Connect picks an SMS provider,
' keeping its SWbemServices object and site code. The constructor then reads the site and console
' versions and derives SupportsInstallBehavior. PublishSMSApplication builds, validates and stores
' a new Application under the connection's authoring scope. UpdateDetectionMethod reloads an
' existing application by package ID, swaps in a PowerShell detection script and saves it with
' retries.
Imports System.Globalization
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ApplicationManagement.MsiInstaller
Imports Microsoft.ConfigurationManagement.ApplicationManagement.Serialization
Imports Microsoft.ConfigurationManagement.AdminConsole
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports PelbeFen.Enums
Imports PelbeFen.ConfigMgr
Imports TordeNia
Imports TordeNia.ConfigMgr
Imports Polly
Imports Polly.Retry
Imports VellaRix
Imports TorriLor
Imports TorriLor.Extensions

Partial Public Class SccmHelper
    ''' <summary>
    ''' Both thresholds must be met (see the constructor). Version compares component by component,
    ''' so a site at 5.0.8498.1200 passes, but a console at 5.0.8498.1400 is below 5.0.8498.1500 and
    ''' turns the flag off.
    ''' </summary>
    Private ReadOnly MIN_SITE_VERSION_FOR_INSTALL_BEHAVIOR As Version = New Version("5.00.8498.1000")
Private ReadOnly MIN_CONSOLE_VERSION_FOR_INSTALL_BEHAVIOR As Version = New Version("5.00.8498.1500")

#Region "Fields"
Private Const ADMIN_COMMENT As String = "Created by RallaTix Version"
''' <summary>
''' Stays 0.0 until the constructor reads the real versions.
''' </summary>
Private _ConsoleVersion As Version = New Version
Private _SccmVersion As Version = New Version
Private _SiteId As String
Private _ConnectionManager As WqlConnectionManager
Private _SecurityScopes As New List(Of SmsSecuredCategory)
Private _ServerName As String = String.Empty
Private _SmsProviderMachineName As String = String.Empty
''' <summary>
''' Late-bound SWbemServices; Connect assigns it only after a non-Nothing connection to a site
''' namespace.
''' </summary>
Private _SwbemServices As Object = Nothing
Private _SiteCode As String = String.Empty
Private _SupportsInstallBehavior As Boolean = False
Private _Password As String = String.Empty
Private _Username As String = String.Empty
#End Region

#Region "Properties"
Public ReadOnly Property ConsoleVersion As Version
Get
Return Me._ConsoleVersion
End Get
End Property
Public ReadOnly Property SccmVersion As Version
Get
Return Me._SccmVersion
End Get
End Property
Public ReadOnly Property SiteId As String
Get
Return Me._SiteId
End Get
End Property
Private Property ConnectionManager As WqlConnectionManager
Get
Return Me._ConnectionManager
End Get
Set(value As WqlConnectionManager)
Me._ConnectionManager = value
End Set
End Property
Public Property SecurityScopes As List(Of SmsSecuredCategory)
Get
Return Me._SecurityScopes
End Get
Set(value As List(Of SmsSecuredCategory))
Me._SecurityScopes = value
End Set
End Property
Private Property ServerName As String
Get
Return Me._ServerName
End Get
Set(value As String)
Me._ServerName = value
End Set
End Property
Private Property SmsProviderMachineName As String
Get
Return Me._SmsProviderMachineName
End Get
Set(value As String)
Me._SmsProviderMachineName = value
End Set
End Property
''' <summary>
''' VB type: SWbemServices
''' </summary>
Private Property SwbemServices As Object
Get
Return Me._SwbemServices
End Get
Set(value As Object)
Me._SwbemServices = value
End Set
End Property
Public Property SiteCode As String
Get
Return Me._SiteCode
End Get
Set(value As String)
Me._SiteCode = value
End Set
End Property
Public ReadOnly Property SupportsInstallBehavior As Boolean
Get
Return Me._SupportsInstallBehavior
End Get
End Property
Private Property Password As String
Get
Return Me._Password
End Get
Set(value As String)
Me._Password = value
End Set
End Property
Private Property Username As String
Get
Return Me._Username
End Get
Set(value As String)
Me._Username = value
End Set
End Property
#End Region

''' <summary>
''' An empty username makes ConnectServer use the calling process's own identity; Connect logs that
''' case as the SYSTEM account.
''' </summary>
Sub New(remoteComputerName As String,
Optional username As String = "",
Optional password As String = "")
Dim CultureInfo As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
Me.ServerName = remoteComputerName
Me.Username = username
Me.Password = password


' Runs outside the Try, so a connection failure propagates with its own exception instead of being
' turned into UnauthorizedAccessException.
SetupConnection()

Try
' Any exception in this block, including the NotSupportedException for versions below major 5, is
' logged with its type and rethrown as UnauthorizedAccessException, so callers see only that type.
Me._SccmVersion = GetSccmServerVersion()
Me._SiteId = GetConfigMgrSupportId()
Me._ConsoleVersion = AssemblyResolver.GetAdminConsoleVersion()
'Don't need the true version, just the major version.
If (Me.SccmVersion.Major < 5) Then
	Dim NotSupportedException As NotSupportedException = New NotSupportedException(String.Format("{0} is not a supported ConfigMgr version.", Me.SccmVersion))
	Throw NotSupportedException
End If
Me._SupportsInstallBehavior = Me.SccmVersion >= Me.MIN_SITE_VERSION_FOR_INSTALL_BEHAVIOR AndAlso Me.ConsoleVersion >= Me.MIN_CONSOLE_VERSION_FOR_INSTALL_BEHAVIOR
Catch ex As Exception
Logger.Write(String.Format("{0} {1} {2}", My.Resources.Err_GettingSccmVersion, ex.Message, GetExceptionTypeFullName(ex)), Logger.Severity.Errors)
Logger.Write(My.Resources.Err_InsufficientPermissions, Logger.Severity.Errors)
Throw New UnauthorizedAccessException("Insufficient permissions for the computer account or connection account.")
End Try

End Sub

''' <summary>
''' Order matters: Connect prefers SmsProviderMachineName, so the connection manager and that name
''' must be set first.
''' </summary>
Private Sub SetupConnection()
ConnectionManager = GetConnectionManager()

SmsProviderMachineName = GetConfigMgrProviderMachineName()

Connect()
End Sub

Private Sub Connect()
Dim wmiLocator As Object
Dim providers As Object
Dim results As New List(Of SMSProviderLocation)
Dim providerItem As Object
Dim swbemServicesObj As Object
Dim selectedProvider As SMSProviderLocation

'If you get failures hire, swbemservice is not a com obj it is the return when 
'connecting to the stupid wmi provider.  we need the swbemlocator obj for connection'
Logger.Write(String.Format("Getting the list of SMS_ProviderLocation from [{0}]", Me.ServerName), Logger.Severity.Information)
wmiLocator = CreateObject("WbemScripting.SWbemLocator")
' 6 is the WMI packet-privacy authentication level, applied to every connection this locator
' makes.
wmiLocator.Security_.AuthenticationLevel = 6
If Not String.IsNullOrEmpty(Me.Username) Then
Logger.Write(String.Format("Username={0}{1}", Me.Username, If(Not String.IsNullOrEmpty(Me.Password), " and provided password", " and no password")), Logger.Severity.Information)
Else
Logger.Write("Using SYSTEM account", Logger.Severity.Information)
End If


' This first connection to root\sms on the configured server is used only to list
' SMS_ProviderLocation; it is replaced by a site-namespace connection below.
swbemServicesObj = wmiLocator.ConnectServer(Me.ServerName, "root\sms", Me.Username, Me.Password)

providers = swbemServicesObj.InstancesOf("SMS_ProviderLocation")

'converting our list to strong type objects
For Each providerItem In providers
' Copies the late-bound WMI properties into typed objects so the filters below can be written as
' lambdas.
results.Add(New SMSProviderLocation(providerItem.Machine,
									providerItem.NamespacePath,
									providerItem.ProviderForLocalSite,
									providerItem.SiteCode))
Next
selectedProvider = Nothing
' Provider choice, with matches on local-site providers only and case-insensitive machine names:
' first the preferred provider name, then the configured server name, otherwise every local-site
' provider in turn. Example: server cm01, preferred cm02, with cm02 listed as local, connects to
' cm02 at root\sms\site_ plus its site code.
If Not String.IsNullOrWhiteSpace(SmsProviderMachineName) AndAlso
  results.Exists(Function(smsProv) smsProv.ProviderForLocalSite AndAlso
													smsProv.Machine.Equals(SmsProviderMachineName, StringComparison.InvariantCultureIgnoreCase)) Then
selectedProvider = results.First(Function(smsProv) smsProv.ProviderForLocalSite AndAlso
												   smsProv.Machine.Equals(SmsProviderMachineName, StringComparison.InvariantCultureIgnoreCase))
Logger.Write(String.Format("Connecting to preferred ProviderMachineName returned from WqlConnectionManager - {0}", SmsProviderMachineName),
						   Logger.Severity.Debug)
swbemServicesObj = wmiLocator.ConnectServer(selectedProvider.Machine, "root\sms\site_" + selectedProvider.SiteCode, Me.Username, Me.Password)
ElseIf results.Exists(Function(smsProv) smsProv.ProviderForLocalSite AndAlso
									smsProv.Machine.Equals(Me.ServerName, StringComparison.InvariantCultureIgnoreCase)) Then
selectedProvider = results.First(Function(smsProv) smsProv.ProviderForLocalSite AndAlso
									smsProv.Machine.Equals(Me.ServerName, StringComparison.InvariantCultureIgnoreCase))
Logger.Write(String.Format("ProviderMachineName {0} was not returned as available from SMS_ProviderLocation - Connecting to {1} as defined in settings",
						   SmsProviderMachineName,
						   selectedProvider.Machine),
						   Logger.Severity.Warning)
swbemServicesObj = wmiLocator.ConnectServer(selectedProvider.Machine, "root\sms\site_" + selectedProvider.SiteCode, Me.Username, Me.Password)
Else
Logger.Write(String.Format("Unable to identify SMSProviderLocation matching {0} or {1} - falling back to looping full list of available providers",
					   SmsProviderMachineName,
					   Me.ServerName),
					   Logger.Severity.Errors)
swbemServicesObj = Nothing
' If no provider is local to its site, this loop does not run, swbemServicesObj stays Nothing and
' the check below throws.
For Each selectedProvider In results.Where(Function(smsProv) smsProv.ProviderForLocalSite)
	Logger.Write(String.Format("Connecting to {0}", selectedProvider.Machine), Logger.Severity.Information)
	swbemServicesObj = wmiLocator.ConnectServer(selectedProvider.Machine, "root\sms\site_" + selectedProvider.SiteCode, Me.Username, Me.Password)
	If swbemServicesObj IsNot Nothing Then
		Exit For
	End If
Next
End If


' Every branch that sets swbemServicesObj also sets selectedProvider, so past this check
' selectedProvider is not Nothing.
If swbemServicesObj Is Nothing Then
Logger.Write(My.Resources.Err_SccmServicesReturnsNothing, Logger.Severity.Errors)
Throw New Exception(My.Resources.Err_SccmServicesReturnsNothing)
End If
'Them SWbemServices object does not return itself but for some reason they still have it configured for returning SWbemServices'
Me.SwbemServices = swbemServicesObj
' Replaces any site code set earlier through the public setter with the connected provider's site
' code.
Me.SiteCode = selectedProvider.SiteCode
Logger.Write(String.Format("{0} {1} and site code={2}", My.Resources.Info_SuccessfullyConnected, selectedProvider.Machine, selectedProvider.SiteCode), Logger.Severity.Debug)
End Sub

#Region "Catalog Application"
''' <summary>
''' Creates an application in the SCCM Software Library
''' </summary>
''' <param name="smsApp">SmsApplication</param>
Public Function PublishSMSApplication(smsApp As SmsApplication) As String
Logger.Write(String.Format("{0} {1}", My.Resources.Info_PublishingSccmApp, smsApp.Title), Logger.Severity.Debug)

' Set before the Application and its deployment type are created, so new objects take the site's
' authoring scope.
NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(Me.ConnectionManager)
'get new empty application
Dim app = New Microsoft.ConfigurationManagement.ApplicationManagement.Application()
With app
' With RemoveAppVersion set, the version text is stripped from the title; otherwise the title is
' used unchanged.
.Title = If(Not smsApp.RemoveAppVersion, smsApp.Title, RemoveVersionFromTitle(smsApp.Title, smsApp.Version))

.Publisher = smsApp.Manufacturer
.SoftwareVersion = smsApp.Version
' Task-sequence installation is allowed only for install-for-system behavior; a requested per-user
' app never gets it.
.AutoInstall = smsApp.AllowAppTaskSequence AndAlso smsApp.InstallationBehavior = InstallationBehavior.InstallForSystem
' HH is the 24-hour clock, so 14:05 local time is written as
' 14:05:00.
.ReleaseDate = String.Format("{0:yyyy-MM-dd HH:mm:ss}", DateTime.Now)
.Description = $"{ADMIN_COMMENT} {My.Application.Info.Version.ToString}"

' Each published application gets exactly one deployment type, built from the same SmsApplication.
.DeploymentTypes.Add(CreateDeploymentType(smsApp))

'clear the default language and messagge
.DisplayInfo.Clear()
' Cleared first so that the single entry added below is the only display info, in the default
' language.
.DisplayInfo.DefaultLanguage = smsApp.Language

Dim displayInfo As AppDisplayInfo = GetDisplayInfo(smsApp)

'add updated default information
.DisplayInfo.Add(displayInfo)

'check the integrity of an object
.Validate()
End With

Return Store(app, smsApp)
End Function
''' <summary>
''' Resets the authoring scope so the edit is not made in the scope of a new application version.
''' </summary>
Friend Sub UpdateDetectionMethod(smsApplication As SmsApplication)
'Ensure we're not working in a new app version scope
NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(Me.ConnectionManager)
Dim applicationQuery As String = String.Empty
Dim cmApp As AppManWrapper = Nothing
Dim app As Microsoft.ConfigurationManagement.ApplicationManagement.Application
' Resolves the package ID to the application's model name, then loads the application wrapper from
' that name.
applicationQuery = GetApplicationModelNameFromPackage(smsApplication.PackageID)
cmApp = GetApplicationFromModelName(applicationQuery)
app = CType(cmApp.InnerAppManObject, Microsoft.ConfigurationManagement.ApplicationManagement.Application)

For Each deploymentType In app.DeploymentTypes
' Each deployment type is cast to ScriptInstaller, so a deployment type with another installer
' throws InvalidCastException. The language is stored as the enum's name text.
CType(deploymentType.Installer, ScriptInstaller).DetectionScript = New Microsoft.ConfigurationManagement.ApplicationManagement.Script() _
	   With {
	   .Text = smsApplication.PowerShellDetectionScript,
	   .Language = ScriptLanguage.PowerShell.ToString
	   }
Next
' A single save after all deployment types are updated, so the application is written once, with
' retries.
cmApp.PutWithRetry()
End Sub
#End Region

End Class
