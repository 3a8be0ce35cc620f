Imports System.Text.RegularExpressions

''' <summary>
''' Base for anything that can be published to the server. Subclasses decide how folders are cleaned
''' up, moved, updated and published through SccmHelper.
''' </summary>
Public MustInherit Class InstallableItem

    Protected Sub New()
    End Sub

    Public Property AllowAppTaskSequence As Boolean = True
    ''' <summary>Allow the Distribution Point to be Force Installed from the Default Site Boundary</summary>
    Public Property AllowDPFromSiteDefaultBoundary As Boolean = True
    Public Property CanBeUninstalled As Boolean = False
    ''' <summary>The custom localized name and differentiator combination for Windows 10 clients required to split the 32-bit portion of an x64 package.</summary>
    Public Property CustomLocalizedName As String = String.Empty
    ''' <summary>Description / Title Info from Package.xml</summary>
    Public Property Description As String = String.Empty
    ''' <summary>Documentation URL from the Package.xml</summary>
    Public Property Documentation As String = String.Empty
    Public Property EstimatedRuntime As Integer = 5
    ''' <summary>The icon of the SCCM package</summary>
    Public Property Icon As System.Drawing.Bitmap = Nothing
    Public Property IconUrl As String = String.Empty
    Public Property IsDowngradedApp As Boolean = False
    Public Property IsFeatured As Boolean = False
    ''' <summary>Is the Application just x64 capable</summary>
    Public Property IsX64Only As Boolean = False
    Public Property Keywords As String = String.Empty
    Public Property KillProcess As String = String.Empty
    Public Property Language As String = "en"
    Public Property Manufacturer As String = String.Empty
    Public Property MaxRuntime As Integer = 120
    Public Property MsiProductCode As String = String.Empty
    ''' <summary>The PackageID created when importing the package into SCCM</summary>
    Public Property PackageID As String = String.Empty
    ''' <summary>The PowerShell detection script.</summary>
    Public Property PowerShellDetectionScript As String = String.Empty
    Public Property PrivacyUrl As String = String.Empty
    ''' <summary>Is the RallaTix-ScriptRunner.exe /renpackage on Install Command Line</summary>
    Public Property RemoveAppVersion As Boolean = False
    Public Property SourcePath As String = String.Empty
    Public Property SqlSearchInclude As String = String.Empty
    Public Property SqlSearchExclude As String = String.Empty
    Public Property Title As String = String.Empty
    Public Property Version As String = String.Empty

    ''' <summary>
    ''' Picks the longest run of two to four dot-separated numbers, and keeps the first one on ties.
    ''' For example, "Tool 1.2 build 10.0.19041.1" gives "10.0.19041.1".
    ''' </summary>
    Public Shared Function GetVersion(ByRef applicationTitle As String) As String
        Dim version As String = String.Empty
        ' Any failure, including a null title, returns an empty string instead of throwing.
        Try
            Dim versionMatches As MatchCollection = Regex.Matches(applicationTitle, "\d+\.\d+(\.\d+)?(\.\d+)?")
            If versionMatches.Count > 0 Then
                For Each m As Match In versionMatches
                    If String.IsNullOrEmpty(version) Then
                        version = m.Value
                    ElseIf m.Value.Length > version.Length Then
                        version = m.Value
                    End If
                Next
            End If
            ' Matches longer than 30 characters are not treated as versions. A title with no match
            ' also returns empty.
            If version.Length > 30 Then
                Return String.Empty
            End If
        Catch ex As Exception
            ' Ignore Any Exception in Software Regex
            Return String.Empty
        End Try
        Return version
    End Function

    Public MustOverride Sub DeleteEmptyPackageFolder(ByRef folderPath As String)
    Public MustOverride Function MoveToPackageFolder(ByRef rootFolderPath As String, ByRef destinationFolderPath As String) As String
    Public MustOverride Sub UpdateInstallableItem(ByRef sccmHlp As SccmHelper)
    Public MustOverride Function PublishInstallableItem(ByRef sccmHlp As SccmHelper) As String

    ''' <summary>
    ''' True only when all three case-insensitive checks hold: Adobe as manufacturer, a Flash Player
    ''' title, and Internet Explorer in the title.
    ''' </summary>
    Public Function RequireWindows10Exclusion()
        ' fix for Windows10/10x from Adobe
        Return Me.Manufacturer.ToLower.StartsWith("adobe") AndAlso
            Me.Title.ToLower.StartsWith("adobe flash player") AndAlso
            Me.Title.ToLower.Contains("internet explorer")
    End Function

End Class
