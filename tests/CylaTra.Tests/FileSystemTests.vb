Imports System.IO
Imports Xunit

Public Class FileSystemTests

    <Fact>
    Public Sub IsFileLocked_OnlyWhileAnotherHandleHoldsTheFile()
        Dim filePath = Path.GetTempFileName()
        Try
            Using holder As New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                Assert.True(CylaTra.FileSystem.IsFileLocked(filePath))
            End Using
            Assert.False(CylaTra.FileSystem.IsFileLocked(filePath))
            File.Delete(filePath)
            Assert.False(CylaTra.FileSystem.IsFileLocked(filePath))
        Finally
            File.Delete(filePath)
        End Try
    End Sub

    <Fact>
    Public Sub GetRelativePath_KeepsSubfoldersBelowTheBase()
        Dim baseFolder = Path.Combine(Path.GetTempPath(), "bin")

        Assert.Equal(Path.Combine("sub dir", "a.vbs"), CylaTra.FileSystem.GetRelativePath(baseFolder, Path.Combine(baseFolder, "sub dir", "a.vbs")))
    End Sub
End Class
