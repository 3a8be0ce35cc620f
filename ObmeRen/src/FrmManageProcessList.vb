Namespace ObmeRen
Public Class FrmManageProcessList

    ''' <summary>
    ''' Pipe-separated default process list, kept so the dialog can restore it and tell whether the
    ''' user's list still matches it.
    ''' </summary>
    Private _defaultProcessList As String

    Public Sub New(customizedProcessList As String, defaultProcessList As String)
        InitializeComponent()
        _defaultProcessList = defaultProcessList

        Dim processListToShow As List(Of String)
        ' An empty or missing customized list means nothing was customized, so the defaults are
        ' shown instead.
        If String.IsNullOrEmpty(customizedProcessList) Then
            processListToShow = SplitProcessString(defaultProcessList, "|"c)
            For Each process In processListToShow
                LstBxProcesses.Items.Add(process)
            Next
        Else
            processListToShow = SplitProcessString(customizedProcessList, "|"c)
            For Each process In processListToShow
                LstBxProcesses.Items.Add(process)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns an empty string when the list still matches the default, so no customization is
    ''' stored; otherwise the items are joined with "|" in the order they appear.
    ''' </summary>
    ReadOnly Property CustomizedProcessList As String
        Get
            Dim resultAsList = New List(Of String)
            For Each process As String In LstBxProcesses.Items
                resultAsList.Add(process)
            Next

            If IsDefault(resultAsList) Then
                Return String.Empty
            Else
                Return String.Join("|", resultAsList)
            End If
        End Get
    End Property

    Private Function Exists(item As String) As Boolean
        For Each currentItem As String In LstBxProcesses.Items
            ' The comparison ignores case, so "App.exe" and "app.exe" count as the same entry.
            If String.Compare(currentItem, item, True) = 0 Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Order is ignored: the lists match if their counts are equal and every item is in the default
    ''' list, so {"b","a"} matches "a|b". Unlike Exists, Contains here is case-sensitive.
    ''' </summary>
    Private Function IsDefault(processList As List(Of String)) As Boolean
        Dim defaultList = SplitProcessString(_defaultProcessList, "|"c)

        If processList.Count <> defaultList.Count Then
            Return False
        End If

        For Each item In processList
            If defaultList.Contains(item) = False Then
                Return False
            End If
        Next

        Return True
    End Function

    Private Function SplitProcessString(list As String, separator As Char) As List(Of String)
        Dim result As New List(Of String)
        ' Empty pieces are dropped here, whitespace-only pieces are dropped below, and the rest
        ' are trimmed, so " a | | b" yields "a" and "b".
        Dim parts() As String = list.Split({separator}, StringSplitOptions.RemoveEmptyEntries)

        For Each part As String In parts
            If String.IsNullOrWhiteSpace(part) = False Then
                result.Add(part.Trim)
            End If
        Next

        Return result
    End Function

    Private Sub UpdateUI()
        ' Remove is enabled only while an item is selected.
        BtnRemove.Enabled = (LstBxProcesses.SelectedItems IsNot Nothing AndAlso LstBxProcesses.SelectedItems.Count <> 0)
    End Sub

    Private Sub LstBxProcesses_SelectedIndexChanged(sender As Object, e As EventArgs) Handles LstBxProcesses.SelectedIndexChanged
        UpdateUI()
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As EventArgs) Handles BtnAdd.Click
        Try
            ' Input uses commas, unlike the pipe-separated stored form; an empty result, as when
            ' the box is cancelled, adds nothing.
            Dim input = InputBox("Enter a comma separated list of processes to add.")
            If String.IsNullOrEmpty(input) = False Then
                Dim items As List(Of String) = SplitProcessString(input, ","c)

                For Each item As String In items
                    ' The check runs against the list as it grows, so repeats within the same
                    ' input are skipped too.
                    If Exists(item) = False Then
                        LstBxProcesses.Items.Add(item)
                    End If
                Next
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        UpdateUI()
    End Sub

    Private Sub BtnRemove_Click(sender As Object, e As EventArgs) Handles BtnRemove.Click
        Try
            ' The index is captured before removal so the selection stays at the same position.
            ' For example, removing index 2 of 3 items leaves 2 items, so index 1 is selected;
            ' removing the last item gives -1, which clears the selection.
            Dim index = LstBxProcesses.SelectedIndex
            LstBxProcesses.Items.Remove(LstBxProcesses.SelectedItem)

            If index > LstBxProcesses.Items.Count - 1 Then
                LstBxProcesses.SelectedIndex = LstBxProcesses.Items.Count - 1
            Else
                LstBxProcesses.SelectedIndex = index
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        UpdateUI()
    End Sub

    Private Sub BtnResetToDefault_Click(sender As Object, e As EventArgs) Handles BtnResetToDefault.Click
        Try
            ' The list is cleared first so the defaults replace the current items rather than
            ' being appended to them.
            LstBxProcesses.Items.Clear()
            Dim defaultList = SplitProcessString(_defaultProcessList, "|"c)
            For Each processName As String In defaultList
                LstBxProcesses.Items.Add(processName)
            Next
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        UpdateUI()
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' Setting DialogResult closes the modal dialog; after OK, the caller can read
        ' CustomizedProcessList.
        DialogResult = Windows.Forms.DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        DialogResult = Windows.Forms.DialogResult.Cancel
    End Sub

End Class
End Namespace
