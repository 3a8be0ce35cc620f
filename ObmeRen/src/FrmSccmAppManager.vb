' Lists applications from the injected service in a grid, lets the user delete the selected
' applications or their deployments, and copies one application's content source files into a
' chosen folder. When the form is first shown it displays a loading label, then calls Connect and
' ReloadApplications, which refills the grid and sorts it by Publisher. Each row's ModelName cell
' carries the identifier passed back to the service for deleting and extracting. Long operations
' disable the controls with ChangeUIState(False) and re-enable them with ChangeUIState(True),
' while selection changes use the parameterless overload to enable only the buttons that fit the
' selection.
Imports AlroRex.Services.Interfaces
Imports VellaRix

Namespace ObmeRen
Public Class FrmSccmAppManager
    ''' <summary>
    ''' Set once by the constructor; every load, delete and content lookup in this form goes through
    ''' it.
    ''' </summary>
    Private ReadOnly _configMgrService As IConfigMgrService

    Public Sub New(configMgrService As IConfigMgrService)
        InitializeComponent()
        Me._configMgrService = configMgrService
    End Sub

    Private Property ServerName As String = String.Empty
    Private Property Login As String = String.Empty
    Private Property Password As String = String.Empty
    Private Property UseCurrentUserCredential As Boolean = False

    ''' <summary>
    ''' Shows the wait cursor and disables the controls, then enables the reload button and the
    ''' controls again. Any exception is shown in a message box, and the cursor is reset after the
    ''' catch.
    ''' </summary>
    Private Sub Connect()
        Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        Try
            BtnReloadApplications.Enabled = True
            ChangeUIState(True)
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' The whole batch is refused if any selected row has dependents: the DependentDTs and
    ''' DependentTS cells are summed across the selection, so rows with 0/0 and 1/0 give a total of
    ''' 1, a warning is shown, and nothing is deleted.
    ''' </summary>
    Private Sub DeleteApplications()
        If DgvApplications.SelectedRows.Count > 0 Then
            Try

                Dim dependentDTs As Integer = 0
                Dim dependentTS As Integer = 0

                For Each row As DataGridViewRow In DgvApplications.SelectedRows
                    ' These cells hold the numeric values written by ReloadApplications; a value
                    ' that cannot be parsed goes to the outer catch.
                    dependentDTs += Integer.Parse(row.Cells("DependentDTs").Value)
                    dependentTS += Integer.Parse(row.Cells("DependentTS").Value)
                Next

                If (dependentDTs > 0) OrElse (dependentTS > 0) Then
                    MessageBox.Show($"Some application(s) are referenced as a dependency of another application or in Task Sequences.", "Unable to delete application", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If

                If MessageBox.Show("Are you sure you want to delete all the selected applications?", "Delete Applications", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                    Me.Cursor = Cursors.WaitCursor
                    ChangeUIState(False)

                    ' Initialize the progress form
                    Dim progressStatus As String
                    Dim currentProgress As Integer

                    progressStatus = "Deleting application: "
                    Dim frm As New FrmSccmProgress(progressStatus, DgvApplications.SelectedRows.Count)
                    currentProgress = 0
                    frm.Show()

                    ' The selection is copied first because removing rows from the grid changes
                    ' SelectedRows, which cannot be enumerated while it changes.
                    Dim rowsToRemove As New List(Of DataGridViewRow)

                    ' if more than one is selected for deletion

                    For Each row As DataGridViewRow In DgvApplications.SelectedRows
                        rowsToRemove.Add(row)
                    Next

                    For Each row As DataGridViewRow In rowsToRemove
                        ' Each row has its own Try, so a failed deletion shows its error and the
                        ' loop goes on; that row stays in the grid and progress is not advanced
                        ' for it.
                        Try

                            ' Status is reported before and after the service call, and progress
                            ' counts finished deletions; with three rows selected and the second
                            ' failing, it ends at 2 of 3.
                            frm.UpdateStatus(row.Cells("Title").Value, currentProgress)

                            Dim modelName As String = CStr(row.Cells("ModelName").Value)

                            _configMgrService.DeleteApplication(modelName, True)

                            currentProgress += 1
                            frm.UpdateStatus(row.Cells("Title").Value, currentProgress)

                            ' The row is removed only after the service call has returned without
                            ' an exception.
                            DgvApplications.Rows.Remove(row)

                        Catch ex As Exception
                            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    Next
                    frm.Close()
                    Me.Cursor = Cursors.Default
                End If

            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        ChangeUIState(True)
    End Sub

    ''' <summary>
    ''' Unlike DeleteApplications, there is no dependency check and no rows are removed, so
    ''' SelectedRows can be enumerated directly.
    ''' </summary>
    Private Sub DeleteDeployments()
        ' if cell multiselect delete all deployments for selected only

        If DgvApplications.SelectedRows.Count > 0 Then

            If MessageBox.Show("Are you sure you want to delete all deployments for the selected applications?", "Delete Deployments", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                Me.Cursor = Cursors.WaitCursor
                ChangeUIState(False)

                ' Initialize the progress form
                Dim progressStatus As String
                Dim currentProgress As Integer

                progressStatus = "Deleting deployment: "
                Dim frm As New FrmSccmProgress(progressStatus, DgvApplications.SelectedRows.Count)
                currentProgress = 0
                frm.Show()

                ' if more than one is selected for deletion

                For Each row As DataGridViewRow In DgvApplications.SelectedRows

                    Try

                        frm.UpdateStatus(row.Cells("Title").Value, currentProgress)

                        Dim modelName As String = CStr(row.Cells("ModelName").Value)

                        Dim count As Integer = _configMgrService.DeleteDeployments(modelName)

                        ' Subtracts the count returned by the service from the shown number and
                        ' clamps it at zero; a cell holding 2 with a returned count of 3 becomes
                        ' 0.
                        row.Cells("Deployments").Value = Math.Max(0, row.Cells("Deployments").Value - count)
                        currentProgress += 1
                        frm.UpdateStatus(row.Cells("Title").Value, currentProgress)

                    Catch ex As Exception
                        MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try

                Next

                frm.Close()
                Me.Cursor = Cursors.Default
            End If
        End If
        ' Runs even when nothing is selected or the user answers No, so the controls always end up
        ' re-enabled.
        ChangeUIState(True)
    End Sub

    ''' <summary>
    ''' Clears the grid and shows the loading label, then adds one row per DTO returned by the
    ''' service.
    ''' </summary>
    Private Sub ReloadApplications()
        ChangeUIState(False)
        Me.Cursor = Cursors.WaitCursor
        DgvApplications.Rows.Clear()
        ChangeLabelState(True)

        Try
            Dim apps As List(Of TordeNia.ConfigMgr.SmsApplicationDTO) = _configMgrService.GetApplicationDTOs()

            For Each app As TordeNia.ConfigMgr.SmsApplicationDTO In apps
                ' A failure while filling one row is ignored and the loop moves on to the next
                ' application.
                Try

                    ' Rows.Add returns the index of the new row, which is used to address its
                    ' cells by column name.
                    Dim result As Integer = DgvApplications.Rows.Add()

                    DgvApplications.Rows(result).Cells("Publisher").Value = app.Vendor
                    DgvApplications.Rows(result).Cells("Title").Value = app.Name
                    DgvApplications.Rows(result).Cells("Version").Value = app.Version
                    DgvApplications.Rows(result).Cells("Deployments").Value = app.Deployments
                    DgvApplications.Rows(result).Cells("Dependencies").Value = app.Dependencies
                    DgvApplications.Rows(result).Cells("DependentDTs").Value = app.DependentDeploymentTypes
                    DgvApplications.Rows(result).Cells("DependentTS").Value = app.DependentTaskSequences
                    DgvApplications.Rows(result).Cells("ReleaseDate").Value = app.ReleaseDate
                    DgvApplications.Rows(result).Cells("ModelName").Value = app.ModelName
                Catch
                End Try
            Next

            ' Sorting is done once, after all rows are added.
            DgvApplications.Sort(DgvApplications.Columns("Publisher"), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' These run after the catch, so the controls come back and the label is hidden even when
        ' loading failed.
        ChangeUIState(True)
        ChangeLabelState(False)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Adjusts only the selection-dependent buttons: extracting needs exactly one selected row, and
    ''' both deletions need at least one.
    ''' </summary>
    Private Sub ChangeUIState()
        Me.BtnExtractContent.Enabled = (Me.DgvApplications.SelectedRows.Count = 1)
        Me.BtnDeleteDeployments.Enabled = (Me.DgvApplications.SelectedRows.Count > 0)
        Me.BtnDeleteApplications.Enabled = (Me.DgvApplications.SelectedRows.Count > 0)
    End Sub

    ''' <summary>
    ''' False disables the grid and every button. True re-enables the grid, reload and close, and
    ''' applies the same selection rules as the parameterless overload.
    ''' </summary>
    Private Sub ChangeUIState(isEnabled As Boolean)
        Me.DgvApplications.Enabled = isEnabled
        Me.BtnReloadApplications.Enabled = isEnabled
        Me.BtnExtractContent.Enabled = (isEnabled AndAlso Me.DgvApplications.SelectedRows.Count = 1)
        Me.BtnDeleteDeployments.Enabled = (isEnabled AndAlso Me.DgvApplications.SelectedRows.Count > 0)
        Me.BtnDeleteApplications.Enabled = (isEnabled AndAlso Me.DgvApplications.SelectedRows.Count > 0)
        Me.BtnClose.Enabled = isEnabled
    End Sub

    ''' <summary>
    ''' Repositions the label each time it is toggled, so it stays centred if the grid has been
    ''' resized. Any error is swallowed.
    ''' </summary>
    Private Sub ChangeLabelState(isVisible As Boolean)
        Try
            ' Center the label on the DgvApplications
            Dim dgvSize As Size = Me.DgvApplications.Size
            Dim lblSize As Size = Me.LblLoadingData.Size
            ' A 600x400 grid with a 200x20 label puts the label at (200, 190).
            Me.LblLoadingData.Location = New Point((dgvSize.Width - lblSize.Width) / 2, (dgvSize.Height - lblSize.Height) / 2)

            ' Change the visibility of the label
            Me.LblLoadingData.Visible = isVisible

            ' Refresh the label to display the changes
            Me.LblLoadingData.Refresh()
        Catch
        End Try
    End Sub

    Private Sub BtnReloadApplications_Click(sender As Object, e As EventArgs) Handles BtnReloadApplications.Click
        ReloadApplications()
    End Sub

    Private Sub BtnDeleteDeployments_Click(sender As Object, e As EventArgs) Handles BtnDeleteDeployments.Click
        DeleteDeployments()
    End Sub

    Private Sub BtnDeleteApplications_Click(sender As Object, e As EventArgs) Handles BtnDeleteApplications.Click
        DeleteApplications()
    End Sub

    ''' <summary>
    ''' Setting DialogResult to OK is how this button ends the form when it is shown modally.
    ''' </summary>
    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        Me.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>
    ''' Keeps the button states in step with each selection change.
    ''' </summary>
    Private Sub DgvApplications_SelectionChanged(sender As Object, e As EventArgs) Handles DgvApplications.SelectionChanged
        ChangeUIState()
    End Sub

    ''' <summary>
    ''' Opens the help page through Process.Start; a failure to launch is shown in a message box.
    ''' </summary>
    Private Sub lnk_MoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnk_MoreInfo.LinkClicked
        Try
            System.Diagnostics.Process.Start("https://docs.vendor.example/delete-created-applications-in-sccm")
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Connect and ReloadApplications catch their own errors. If an exception still escapes, it is
    ''' shown and the form closes.
    ''' </summary>
    Private Sub FrmSccmAppManager_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ChangeLabelState(True)
            Connect()
            ReloadApplications()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Requires exactly one selected row and a folder picked by the user. For each content item
    ''' with an existing source directory, its files are copied into a subfolder named after the
    ''' ContentID. A missing source shows a warning and the loop continues; other exceptions are
    ''' logged, not shown.
    ''' </summary>
    Private Async Function ExtractContent() As Task
        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        Try
            If DgvApplications.SelectedRows.Count = 1 Then

                Dim row As DataGridViewRow = DgvApplications.SelectedRows(0)
                Logger.Write($"Extracting content of {row.Cells("Publisher").Value} {row.Cells("Title").Value}", Logger.Severity.Information)

                Dim shellApp As New FolderBrowserDialog
                If shellApp.ShowDialog() = DialogResult.OK Then
                    ' Awaited so the UI thread is free while the service looks up the contents for
                    ' this ModelName.
                    Dim contents = Await _configMgrService.GetApplicationContentsFromModelNameAsync(CType(row.Cells("ModelName").Value, String))

                    For Each content In contents
                        If String.IsNullOrEmpty(content.ContentSource) Then Continue For
                        Dim dir = New IO.DirectoryInfo(content.ContentSource)
                        If dir.Exists Then

                            ' With D:\Export chosen and a ContentID of X, the target is
                            ' D:\Export\X.
                            Dim targetDir = IO.Path.Combine(shellApp.SelectedPath, content.ContentID)
                            If IO.Directory.Exists(targetDir) Then
                                Logger.Write($"The folder {targetDir} already exists. It will be deleted.", Logger.Severity.Information)
                                ' The old folder is deleted recursively first, because CopyTo
                                ' below is called without overwrite and would fail on files that
                                ' already exist.
                                IO.Directory.Delete(targetDir, True)
                            End If
                            IO.Directory.CreateDirectory(targetDir)

                            Logger.Write($"Copying file from {dir.FullName} to {targetDir}", Logger.Severity.Information)
                            ' GetFiles without arguments returns only the top-level files, so
                            ' subfolders of the source are not copied.
                            For Each file As IO.FileInfo In dir.GetFiles
                                file.CopyTo(IO.Path.Combine(targetDir, file.Name))
                            Next
                            ' Explorer is opened once for each content item copied.
                            System.Diagnostics.Process.Start("explorer.exe", targetDir)
                        Else
                            MessageBox.Show($"{content.ContentSource} does not exist.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        End If
                    Next
                End If
            Else
                MessageBox.Show("Select one and only one application.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            Logger.WriteException("while extracting a package from SCCM", ex, Logger.Severity.Errors, "", False)
        End Try
        Me.Cursor = Cursors.Default
        ChangeUIState(True)
    End Function

    ''' <summary>
    ''' Async Sub is used because this is an event handler; awaiting lets the cursor and control
    ''' resets in ExtractContent run after the copy finishes.
    ''' </summary>
    Private Async Sub BtnExtractContent_Click(sender As Object, e As EventArgs) Handles BtnExtractContent.Click
        Await ExtractContent()
    End Sub


End Class
End Namespace
