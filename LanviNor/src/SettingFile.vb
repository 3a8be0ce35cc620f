''' <summary>
''' A settings file in the backup folder. Sorting puts the most recently written file first.
''' </summary>
Public Class SettingFile
    Implements IComparable(Of SettingFile)

    Public Sub New(path As String, lastWriteTime As Date)
        Me.Path = path
        Me.LastWriteTime = lastWriteTime
    End Sub

    Public ReadOnly Property Path As String
    Public ReadOnly Property LastWriteTime As Date

    Public Function CompareTo(other As SettingFile) As Integer Implements IComparable(Of SettingFile).CompareTo
        Return other.LastWriteTime.CompareTo(Me.LastWriteTime)
    End Function
End Class
