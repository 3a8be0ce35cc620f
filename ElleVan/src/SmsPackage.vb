' A standard package built from a title and a source folder, with Version derived from the title.
' It computes a target path under a Packages subtree, removes folders left empty, and hands itself
' to SccmHelper for update or publishing.
Imports System.IO

Public Class SmsPackage
    Inherits InstallableItem

    Public Sub New(ByVal title As String, ByVal folderPath As String)
        Me.Title = title
        ' GetVersion picks the longest dotted number in the title, so "App 1.2 build 3.4.5" gives
        ' 3.4.5. It returns an empty string when there is no match.
        Me.Version = InstallableItem.GetVersion(title)
        Me.SourcePath = folderPath
    End Sub

    ''' <summary>
    ''' Indicates the type of package object. “0” = Standard Package object without a 
    ''' program or an Alternate Content Provider (ACP) object; “3” = ACP object
    ''' </summary>
    Public Property PackageType As UInt32 = 0
    Public Property SourceFlag As PackageSourceFlag = PackageSourceFlag.STORAGE_DIRECT

    Public Enum PackageSourceFlag
        STORAGE_NEEDS_SPECIFYING = 0
        STORAGE_NO_SOURCE = 1
        STORAGE_DIRECT = 2
        STORAGE_COMPRESS = 3
        STORAGE_LOCAL = 4
    End Enum

    Public Overrides Sub DeleteEmptyPackageFolder(ByRef folderPath As String)
        Try
            ' The parent is checked before the grandparent, so a grandparent that held only that
            ' parent is already empty when it is checked. Any exception is swallowed.
            Dim parentFolder As DirectoryInfo = New DirectoryInfo(folderPath).Parent
            Dim grandParentFolder As DirectoryInfo = parentFolder.Parent
            DeleteEmptyFolder(parentFolder)
            DeleteEmptyFolder(grandParentFolder)
        Catch ex As Exception
            ' Just catch the exception and do an empty handle
        End Try
    End Sub

    Private Sub DeleteEmptyFolder(ByRef folder As DirectoryInfo)
        ' Delete without arguments is not recursive, so only a folder with no files and no
        ' subfolders is removed.
        If folder.Exists AndAlso folder.GetFiles.Count = 0 AndAlso folder.GetDirectories.Count = 0 Then
            folder.Delete()
        End If
    End Sub

    Public Overrides Function MoveToPackageFolder(ByRef rootFolderPath As String, ByRef destinationFolderPath As String) As String
        If Not Me.IsDowngradedApp Then
            Dim destinationFolder As New DirectoryInfo(destinationFolderPath)
            ' Only a destination exactly three levels under the root (root\vendor\version\package)
            ' is remapped, compared ignoring case. For example, C:\Src\Acme\1.0\Pkg becomes
            ' C:\Src\Packages\Acme\1.0\Pkg.
            If String.Compare(destinationFolder.Parent.Parent.Parent.FullName, rootFolderPath, True) = 0 Then
                Dim packageFolderName As String = destinationFolder.Name
                Dim versionFolderName As String = destinationFolder.Parent.Name
                Dim vendorName As String = destinationFolder.Parent.Parent.Name
                Return Path.Combine(rootFolderPath, "Packages", vendorName, versionFolderName, packageFolderName)
            End If
        End If
        Return destinationFolderPath
    End Function

    Public Overrides Sub UpdateInstallableItem(ByRef sccmHlp As ElleVan.SccmHelper)
        sccmHlp.UpdateSmsPackage(Me)
    End Sub

    Public Overrides Function PublishInstallableItem(ByRef sccmHlp As SccmHelper) As String
        Dim package As String = sccmHlp.CreatePackage(Me)

        ' The program is attached to the package string returned above, so the package has to be
        ' created first.
        Dim program As New SmsProgam
        program.Name = "Install"
        program.CommandLine = "RallaTix-ScriptRunner.exe /InstallPackage"
        program.IsX64Only = Me.IsX64Only
        program.Comment = Me.Description
        sccmHlp.CreateProgram(package, program)

        Return package

    End Function

End Class
