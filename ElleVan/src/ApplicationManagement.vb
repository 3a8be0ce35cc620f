' Models an installable item and a site component for the Configuration Manager libraries it
' imports. SmsApplication validates title, search filter and source folder in its constructor,
' deriving Version from the title, then passes itself whole to an SccmHelper to publish, update,
' republish or refresh detection. The publish, update and republish wrappers re-run
' CheckRequisites first, while UpdateDetectionMethod calls the helper directly. SmsComponent is a
' plain holder for component name, type, accepted controls, server and site code.
Imports System.Security.AccessControl
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports PelbeFen.Enums
Imports TordeNia
Imports TorriLor.StringExtension

Public Class SmsApplication

    ''' <summary>
    '''     An installable Item (Software, Update, etc.)
    ''' </summary>
    ''' <param name="title"></param>
    ''' <param name="sqlSearchInclude"></param>
    ''' <param name="folderPath"></param>
    Public Sub New(title As String, sqlSearchInclude As String, folderPath As String)
        ' The version comes only from the title, so a title without a release number is rejected
        ' with ArgumentOutOfRangeException before the other arguments are checked.
        Dim versionFromTitle = title.ExtractReleaseNumber
        If String.IsNullOrEmpty(versionFromTitle) Then Throw New ArgumentOutOfRangeException(NameOf(versionFromTitle))
        If String.IsNullOrEmpty(title) Then Throw New ArgumentNullException(NameOf(title))
        If String.IsNullOrEmpty(sqlSearchInclude) Then Throw New ArgumentNullException(NameOf(sqlSearchInclude))
        If String.IsNullOrEmpty(folderPath) Then Throw New ArgumentNullException(NameOf(folderPath))
        Me.Title = title
        ' Converts SQL LIKE wildcards to glob form, so "Adobe%Reader_" is stored as
        ' "Adobe*Reader?"; only the constructor argument is converted, not later assignments to
        ' the property.
        Me.SqlSearchInclude = sqlSearchInclude.Replace("%", "*").Replace("_", "?")
        Me.Version = versionFromTitle
        Me.SourcePath = folderPath
    End Sub

    ' Read/Write Properties
    Public Property AllowAppTaskSequence As Boolean = True
    Public Property AllowDPFromSiteDefaultBoundary As Boolean = True

    Public Property AllowUserInteraction As Boolean = False

    Public Property Architecture As OSArchitecture = OSArchitecture.Both

    Public Property CanBeUninstalled As Boolean = False

    Public Property CustomLocalizedName As String = String.Empty

    Public Property Description As String = String.Empty

    Public Property Documentation As String = String.Empty

    Public Property EnforceSecurityScopes As Boolean = False

    Public Property EstimatedRuntime As Integer = 5

    Public Property Icon As Drawing.Bitmap = Nothing

    Public Property IconUrl As String = String.Empty

    Public Property InstallationBehavior As InstallationBehavior = InstallationBehavior.PerUser

    Public Property IsDowngradedApp As Boolean = False

    Public Property IsFeatured As Boolean = False

    Public Property Keywords As String = String.Empty

    Public Property KillProcess As String = String.Empty

    Public Property Language As String = "en"

    Public Property LogonRequirement As LogonRequirement = LogonRequirement.LoggedOnOrOff

    Public Property Manufacturer As String = String.Empty

    Public Property MaxRuntime As Integer = 120

    Public Property MsiProductCode As String = String.Empty

    Public Property OSRequirement As OSRequirement = OSRequirement.None

    Public Property PackageID As String = String.Empty

    Public Property PowerShellDetectionScript As String = String.Empty

    Public Property PrivacyUrl As String = String.Empty

    Public Property ProgramVisibility As ProgramVisibility = ProgramVisibility.Normal

    ''' <summary>
    ''' The collection properties start as empty lists, so callers can add entries without a null
    ''' check.
    ''' </summary>
    Public Property RegKeyDetection As New List(Of RegistryDetection)

    Public Property RemoveAppVersion As Boolean = False

    Public Property ReturnCodes As New List(Of ReturnCodeEntry)

    Public Property RestartBehavior As RestartBehavior = RestartBehavior.BasedOnExitCode

    Public Property RunAs32On64 As Boolean = False

    Public Property SecurityScopes As New List(Of String)

    Public Property SourcePath As String = String.Empty

    Public Property SqlSearchInclude As String = String.Empty

    Public Property SqlSearchExclude As String = String.Empty

    ''' <summary>
    ''' Defaults to the SQL wildcard "%" and, unlike SqlSearchInclude, is not converted to glob
    ''' form.
    ''' </summary>
    Public Property SqlSearchVersionInclude As String = "%"

    Public Property Title As String = String.Empty

    Public Property Version As String = String.Empty

    ' ReadOnly List Properties
    Public ReadOnly Property AdminCategories As New List(Of String)

    Public ReadOnly Property UserCategories As New List(Of String)

    Enum OSArchitecture
        x86
        x64
        Both
    End Enum

    ''' <summary>
    ''' Properties stay writable after construction, so the filter and version can be emptied later;
    ''' this re-check makes the publish and update calls throw ArgumentException with a resource
    ''' message that includes the title.
    ''' </summary>
    Private Sub CheckRequisites()
        If String.IsNullOrEmpty(SqlSearchInclude) Then _
            Throw New ArgumentException($"{Title} {My.Resources.Err_NoTitleFilter}")
        If String.IsNullOrEmpty(Version) Then _
            Throw New ArgumentException($"{My.Resources.Err_NoVersionInTitle} {Title}")
    End Sub

    ''' <summary>
    ''' Creates a new application object, detection method, etc. in SCCM
    ''' </summary>
    ''' <param name="sccmHlp"></param>
    Public Function PublishInstallableItem(sccmHlp As SccmHelper) As String
        ' Validation runs first, so the helper is never called with an empty filter or version;
        ' the helper's return string is passed back unchanged.
        CheckRequisites()
        Return sccmHlp.PublishSMSApplication(Me)
    End Function

    ''' <summary>
    ''' Compares lower-cased text, so the case of the input does not matter. Manufacturer "Adobe
    ''' Systems" with title "Adobe Flash Player 32 Internet Explorer" gives True. If any of the
    ''' three tests fails, the result is False.
    ''' </summary>
    Public Function RequireWindows10Exclusion() As Boolean
        If Manufacturer.ToLower.StartsWith("adobe") AndAlso
           Title.ToLower.StartsWith("adobe flash player") AndAlso Title.ToLower.Contains("internet explorer") Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Updates everything, except the application code (script installer). For that one, use 'RepublishInstallableItem'
    ''' </summary>
    ''' <param name="sccmHlp"></param>
    Public Sub UpdateInstallableItem(sccmHlp As SccmHelper)
        ' Uses the same validation as publishing, so an item that cannot be published cannot be
        ' updated either.
        CheckRequisites()
        sccmHlp.UpdateSmsApplication(Me)
    End Sub

    ''' <summary>
    ''' Used to update existing applications or deployment types
    ''' </summary>
    ''' <param name="sccmHlp"></param>
    Public Sub RepublishInstallableItem(sccmHlp As SccmHelper)
        CheckRequisites()
        sccmHlp.RepublishSmsApplication(Me)
    End Sub

    ''' <summary>
    ''' Updates the registry detection method(s)
    ''' </summary>
    ''' <param name="sccmHlp"></param>
    Public Sub UpdateDetectionMethod(sccmHlp As SccmHelper)
        ' Unlike the other helper calls, this one skips CheckRequisites, so it runs even when the
        ' filter or version is empty.
        sccmHlp.UpdateDetectionMethod(Me)
    End Sub

End Class

''' <summary>
''' Holds values exactly as given; the constructor checks nothing, and every property can be
''' reassigned afterwards.
''' </summary>
Public Class SmsComponent
    ''' <summary>
    ''' Example VELVEREN Prc: VELVEREN; UR: 1 (SingularApplication); CA: 1029
    ''' </summary>
    ''' <param name="_name"></param>
    ''' <param name="_type"></param>
    ''' <param name="_controlsAccepted"></param>
    ''' <param name="_serverName"></param>
    ''' <param name="_siteCode"></param>
    Public Sub New(_name As String, _type As SmsComponentType, _controlsAccepted As UInteger,
                   _serverName As String, _siteCode As String)
        ComponentName = _name
        ComponentType = _type
        ' Kept as a raw unsigned number with no range check; the summary example pairs it with the
        ' value 1029.
        ControlsAccepted = _controlsAccepted
        ServerName = _serverName
        SiteCode = _siteCode
    End Sub

    Public Property ComponentName As String

    Public Property ComponentType As SmsComponentType

    Public Property ControlsAccepted As UInteger

    Public Property ServerName As String

    Public Property SiteCode As String

End Class
