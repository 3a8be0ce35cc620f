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

    <Fact>
    Public Sub CabinetMembers_ReadBackWhatCompressFilesPacked()
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            Dim source = Path.Combine(root, "in")
            Directory.CreateDirectory(Path.Combine(source, "sub"))
            File.WriteAllText(Path.Combine(source, "Settings.xml"), "<Settings />")
            File.WriteAllText(Path.Combine(source, "sub", "a.txt"), "a")
            Dim cab = Path.Combine(root, "export.cab")
            CylaTra.FileSystem.CompressFiles(source, {"Settings.xml", Path.Combine("sub", "a.txt")}, cab)

            Assert.True(CylaTra.FileSystem.CabinetContainsFile(cab, "settings.xml"))
            Assert.False(CylaTra.FileSystem.CabinetContainsFile(cab, "a.txt"))

            CylaTra.FileSystem.UncompressCabinetFile(cab, Path.Combine(root, "out"))
            Assert.Equal("<Settings />", File.ReadAllText(Path.Combine(root, "out", "Settings.xml")))
            Assert.Equal("a", File.ReadAllText(Path.Combine(root, "out", "sub", "a.txt")))

            CylaTra.FileSystem.ExtractXmlCatalogFromCAB(cab, root)
            Assert.Equal({"Settings.xml", "export.cab"}, Directory.GetFiles(root).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f, StringComparer.Ordinal))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub

    <Fact>
    Public Sub UncompressCabinetFile_InflatesMszipBlocksThatReferBackIntoTheBlockBefore()
        ' fox.txt: the sentence below repeated to 33000 bytes, in two MSZIP blocks; the second block
        ' (6 bytes) is a back-reference into the first one's data.
        Dim cabinet = "TVNDRgAAAAD5AAAAAAAAACwAAAAAAAAAAwEBAAEAAAAAAAAARAAAAAIAAQDogAAAAAAAAAAAIVoAACAAZm94LnR4dAAAAAAAnwAAgENL7crbFYIwFACwVe4ETNMFQItvC9WqML3Mwcl3ks455nY53GKo5fuMsfzi2h7TK8on13hvfO/XJY7l1EWSZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmWZVmW5X3mPwAAAAAGAOgAQ0sbKYoB"
        Dim root = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
        Try
            Directory.CreateDirectory(root)
            File.WriteAllBytes(Path.Combine(root, "fox.cab"), Convert.FromBase64String(cabinet))

            CylaTra.FileSystem.UncompressCabinetFile(Path.Combine(root, "fox.cab"), root)

            Dim expected = String.Concat(Enumerable.Repeat("The quick brown fox jumps over the lazy dog. ", 1000)).Substring(0, 33000)
            Assert.Equal(expected, File.ReadAllText(Path.Combine(root, "fox.txt")))
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
