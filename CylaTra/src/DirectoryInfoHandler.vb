''' <summary>
''' Recursively copies a directory tree: the source folder is recreated by name under the
''' destination, its files are copied in, and then each subfolder is handled the same way.
''' </summary>
Public Module DirectoryInfoHandler

    ''' <summary>
    ''' Kopiert richtung Ziel
    ''' </summary>
    Public Sub CopyTo(ByRef sourceFolder As System.IO.DirectoryInfo, ByRef destinationFolder As System.IO.DirectoryInfo)

        ' Fails before anything is created at the destination.
        If Not sourceFolder.Exists Then
            Throw New System.IO.DirectoryNotFoundException(sourceFolder.FullName)
        End If

        Dim _NewDestination = New IO.DirectoryInfo(IO.Path.Combine( _
                                      destinationFolder.FullName, _
                                      sourceFolder.Name))

        If Not _NewDestination.Exists Then
            _NewDestination.Create()
        End If

        For Each _File As System.IO.FileInfo In sourceFolder.GetFiles()
            ' Overwrite is off, so an existing file with the same name raises an exception and
            ' leaves the copy incomplete.
            _File.CopyTo(IO.Path.Combine(_NewDestination.FullName, _File.Name), False)
        Next

        For Each _SubFolder As System.IO.DirectoryInfo In sourceFolder.GetDirectories()
            ' Example: source\a ends up at destination\source\a.
            CopyTo(_SubFolder, New IO.DirectoryInfo(_NewDestination.FullName))
        Next

    End Sub


End Module
