Imports System.IO
Imports Xunit

Public Class DirectoryInfoHandlerTests
    Implements IDisposable

    Private ReadOnly _root As New DirectoryInfo(Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString()))

    Public Sub Dispose() Implements IDisposable.Dispose
        _root.Delete(True)
    End Sub

    Private Function MakeSource() As DirectoryInfo
        Dim source = _root.CreateSubdirectory("app")
        File.WriteAllText(Path.Combine(source.FullName, "setup.exe"), "x")
        File.WriteAllText(Path.Combine(source.CreateSubdirectory("lang").FullName, "de.xml"), "y")
        Return source
    End Function

    <Fact>
    Public Sub CopyTo_RecreatesSourceFolderWithSubfoldersInDestination()
        Dim destination = _root.CreateSubdirectory("dest")

        CylaTra.DirectoryInfoHandler.CopyTo(MakeSource(), destination)

        Assert.Equal("x", File.ReadAllText(Path.Combine(destination.FullName, "app", "setup.exe")))
        Assert.Equal("y", File.ReadAllText(Path.Combine(destination.FullName, "app", "lang", "de.xml")))
    End Sub

    <Fact>
    Public Sub CopyTo_FailsOnMissingSourceOrExistingTargetFile()
        Dim destination = _root.CreateSubdirectory("dest")
        Dim source = MakeSource()

        Assert.Throws(Of DirectoryNotFoundException)(Sub() CylaTra.DirectoryInfoHandler.CopyTo(New DirectoryInfo(Path.Combine(_root.FullName, "none")), destination))
        CylaTra.DirectoryInfoHandler.CopyTo(source, destination)
        Assert.Throws(Of IOException)(Sub() CylaTra.DirectoryInfoHandler.CopyTo(source, destination))
    End Sub
End Class
