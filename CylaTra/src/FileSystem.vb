''' <summary>
''' File and folder helpers shared by the service and the settings programs. Failures that a
''' helper swallows are reported through FileSystemLog.
''' </summary>
Public NotInheritable Class FileSystem

    Private Const REGISTRY_BASE_KEY As String = "SOFTWARE\RallaTix Publishing Service"

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The process's current directory, not the assembly location.
    ''' </summary>
    Public Shared Function GetCurrentDirectory() As String
        Return Environment.CurrentDirectory
    End Function

    ''' <summary>
    ''' The install folder stored as "Path" under the service's machine key; the running program's
    ''' folder when that value is missing.
    ''' </summary>
    Public Shared Function GetInstallDirectory() As String
        Try
            Using key As RegistryKey = Registry.LocalMachine.OpenSubKey(REGISTRY_BASE_KEY, False)
                Dim path = TryCast(key?.GetValue("Path"), String)
                If Not String.IsNullOrWhiteSpace(path) Then
                    Return path
                End If
            End Using
        Catch ex As Exception
            FileSystemLog.Exception?.Invoke("while reading the install directory from the registry", ex)
        End Try
        Return AppDomain.CurrentDomain.BaseDirectory
    End Function

    Public Shared Function GetSystemTempFolder() As String
        Return Path.GetTempPath()
    End Function

    ''' <summary>
    ''' Deletes the folder with everything in it. True when the folder is gone afterwards; a failure
    ''' is logged and gives False.
    ''' </summary>
    Public Shared Function DeleteFolder(folderPath As String) As Boolean
        Try
            If Directory.Exists(folderPath) Then
                Directory.Delete(folderPath, True)
            End If
            Return True
        Catch ex As Exception
            FileSystemLog.Exception?.Invoke($"while deleting the folder {folderPath}", ex)
            Return False
        End Try
    End Function

    Public Shared Sub DeleteFile(filePath As String)
        If File.Exists(filePath) Then
            File.Delete(filePath)
        End If
    End Sub

    Public Shared Sub CreateFolder(folderPath As String)
        Directory.CreateDirectory(folderPath)
    End Sub

    Public Shared Sub CreateFolderForFile(filePath As String)
        CreateFolder(Path.GetDirectoryName(Path.GetFullPath(filePath)))
    End Sub

    ''' <summary>
    ''' Copies the file into the destination folder, which is created when missing, under its own
    ''' name or newName, replacing a file already there.
    ''' </summary>
    Public Shared Sub CopyFile(source As FileInfo, destinationFolder As String, Optional newName As String = Nothing)
        CreateFolder(destinationFolder)
        source.CopyTo(Path.Combine(destinationFolder, If(String.IsNullOrEmpty(newName), source.Name, newName)), True)
    End Sub

    ''' <summary>
    ''' True for a rooted path without invalid characters, whether or not the folder exists.
    ''' </summary>
    Public Shared Function IsValidFolderPath(folderPath As String) As Boolean
        If String.IsNullOrWhiteSpace(folderPath) OrElse folderPath.IndexOfAny(Path.GetInvalidPathChars()) >= 0 Then
            Return False
        End If
        Try
            Return Path.IsPathRooted(folderPath) AndAlso Path.GetFullPath(folderPath).Length > 0
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Replaces each character that a file or folder name cannot hold with an underscore.
    ''' </summary>
    Public Shared Function SanitizeFolderName(name As String) As String
        Return SanitizeFilename(name)
    End Function

    Public Shared Function SanitizeFilename(name As String) As String
        Dim invalid = Path.GetInvalidFileNameChars()
        Return New String(name.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray())
    End Function

    ''' <summary>
    ''' The path of fullPath relative to basePath, for a file inside that folder: "sub\a.vbs".
    ''' </summary>
    Public Shared Function GetRelativePath(basePath As String, fullPath As String) As String
        Dim baseFolder = Path.GetFullPath(basePath).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim relative = New Uri(baseFolder).MakeRelativeUri(New Uri(Path.GetFullPath(fullPath)))
        Return Uri.UnescapeDataString(relative.ToString()).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>
    ''' Reads a text file as Windows-1252 when useSccmEncoding is set, else as UTF-8.
    ''' </summary>
    Public Shared Function GetFileContent(filePath As String, Optional useSccmEncoding As Boolean = False) As String
        Return File.ReadAllText(filePath, If(useSccmEncoding, Encoding.GetEncoding(1252), Encoding.UTF8))
    End Function

    Public Shared Async Function ReadAllTextAsync(filePath As String) As Task(Of String)
        Using reader As New StreamReader(filePath)
            Return Await reader.ReadToEndAsync().ConfigureAwait(False)
        End Using
    End Function

    ''' <summary>
    ''' True when another handle keeps the file from being opened exclusively. A missing file is not
    ''' locked.
    ''' </summary>
    Public Shared Function IsFileLocked(filePath As String) As Boolean
        If Not File.Exists(filePath) Then
            Return False
        End If
        Try
            Using stream As New FileStream(filePath, FileMode.Open, FileAccess.ReadWrite, FileShare.None)
            End Using
            Return False
        Catch ex As IOException
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Compares the free space of the drive that holds the path (the ready drive with the longest
    ''' matching root) with the bytes needed.
    ''' </summary>
    Public Shared Function HasEnoughFreespace(folderPath As String, neededBytes As ULong) As Boolean
        Dim fullPath = Path.GetFullPath(folderPath)
        Dim drive = DriveInfo.GetDrives().
            Where(Function(d) d.IsReady AndAlso fullPath.StartsWith(d.RootDirectory.FullName, StringComparison.OrdinalIgnoreCase)).
            OrderByDescending(Function(d) d.RootDirectory.FullName.Length).
            FirstOrDefault()
        If drive Is Nothing Then
            Throw New IOException($"No ready drive holds {fullPath}.")
        End If
        Return CULng(drive.AvailableFreeSpace) >= neededBytes
    End Function

    ''' <summary>
    ''' Whole megabytes, rounded up, so that a size above zero never gives 0.
    ''' </summary>
    Public Shared Function ConvertBytesToMegabytes(bytes As Long) As Integer
        Return CInt(Math.Ceiling(bytes / 1048576.0))
    End Function

    ''' <summary>
    ''' A size in the largest unit (B, KB, MB, GB, TB; 1024 each) that keeps it at or above 1, with
    ''' two decimals: 1536 gives "1.50 KB".
    ''' </summary>
    Public Shared Function GetFormattedFileSize(bytes As Long) As String
        Dim units = {"B", "KB", "MB", "GB", "TB"}
        Dim size As Double = bytes
        Dim unit = 0
        While Math.Abs(size) >= 1024 AndAlso unit < units.Length - 1
            size /= 1024
            unit += 1
        End While
        Return If(unit = 0, $"{bytes} B", size.ToString("0.00", Globalization.CultureInfo.InvariantCulture) & " " & units(unit))
    End Function

    ''' <summary>
    ''' Packs the files, given relative to rootFolderPath, into a cabinet, keeping their relative
    ''' paths. An empty list writes no cabinet.
    ''' </summary>
    Public Shared Sub CompressFiles(rootFolderPath As String, sourceFiles As IList(Of String), cabFilePath As String)
        If sourceFiles.Any() Then
            Call New CabInfo(cabFilePath).PackFiles(rootFolderPath, sourceFiles, sourceFiles)
        End If
    End Sub

    ''' <summary>
    ''' Extracts every file of the cabinet into the destination folder, which is created when
    ''' missing, keeping their relative paths and replacing files already there.
    ''' </summary>
    Public Shared Sub UncompressCabinetFile(cabFilePath As String, destinationFolder As String)
        Call New CabInfo(cabFilePath).Unpack(destinationFolder)
    End Sub

    ''' <summary>
    ''' True when the cabinet holds fileName, in any letter case, at its root, where
    ''' UncompressCabinetFile puts it straight into the destination folder.
    ''' </summary>
    Public Shared Function CabinetContainsFile(cabFilePath As String, fileName As String) As Boolean
        Return New CabInfo(cabFilePath).GetFiles().Any(Function(f) f.Path.Length = 0 AndAlso String.Equals(f.Name, fileName, StringComparison.OrdinalIgnoreCase))
    End Function

    ''' <summary>
    ''' Extracts the XML files of a downloaded catalog cabinet straight into the destination folder,
    ''' beside the cabinet, replacing files already there.
    ''' </summary>
    Public Shared Sub ExtractXmlCatalogFromCAB(cabFilePath As String, destinationFolder As String)
        Dim cabinet As New CabInfo(cabFilePath)
        For Each entry In cabinet.GetFiles().Where(Function(f) f.Name.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
            cabinet.UnpackFile(Path.Combine(entry.Path, entry.Name), Path.Combine(destinationFolder, entry.Name))
        Next
    End Sub

End Class

''' <summary>
''' Each hook is optional and is invoked with ?., so leaving one unset silences that level.
''' </summary>
Public NotInheritable Class FileSystemLog

    Private Sub New()
    End Sub

    Public Shared Property Exception As Action(Of String, Exception)

    Public Shared Property Debug As Action(Of String)

    Public Shared Property Information As Action(Of String)

    Public Shared Property Warning As Action(Of String)

    Public Shared Property [Error] As Action(Of String)

End Class
