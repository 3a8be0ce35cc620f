' Shows a grid of Configuration Manager applications whose first deployment type's install command
' starts with a fixed script runner name, and acts on the selected rows. The constructor only
' stores the connection settings, and the Shown handler then connects and fills the grid. Each
' action disables the controls with ChangeUIState(False), works through the selected rows and
' re-enables them with ChangeUIState(True). Every row keeps its Application object in the AppObj
' cell, so later actions read scope, name and content from it instead of querying the server
' again. A helper created once in Connect is shared by all server calls.
Imports System.IO
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Application = Microsoft.ConfigurationManagement.ApplicationManagement.Application
Imports VellaRix

''' <summary>
''' Lists the applications whose first deployment type runs RallaTix-ScriptRunner.exe, and lets the
''' user remove their deployments, delete them or copy their source files.
''' </summary>
Public Class FrmSccmAppManager

#Region "Private Member Variables"

    ''' <summary>
    ''' Assigned only in Connect and stays Nothing if that fails, so later server calls throw and
    ''' land in their callers' catch blocks.
    ''' </summary>
    Private _sccmHlp As SccmHelper = Nothing

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only copies the settings; no server contact happens until the form is shown.
    ''' </summary>
    Public Sub New(ByRef serverName As String, ByRef useCurrentUser As Boolean, ByRef login As String, ByRef password As String)
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.SiteServerName = serverName
        ' When this flag is True, Connect ignores the login and password stored below.
        Me.UseCurrentUserCredential = useCurrentUser
        Me.UserLogin = login
        Me.UserPassword = password
    End Sub

#End Region

#Region "Properties"

    Private Property SiteServerName As String = String.Empty

    Private Property UserLogin As String = String.Empty

    Private Property UserPassword As String = String.Empty

    Private Property UseCurrentUserCredential As Boolean = False

#End Region

#Region "Private Methods"

    Private Sub Connect()
        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        Try
            ' With the current-user flag set, empty strings go to the helper in place of the
            ' stored login and password. If the constructor throws, the controls stay disabled
            ' until ReloadApplications re-enables them.
            _sccmHlp = New SccmHelper(SiteServerName, If(UseCurrentUserCredential, String.Empty, UserLogin), If(UseCurrentUserCredential, String.Empty, UserPassword))
            BtnReloadApplications.Enabled = True
            ChangeUIState(True)
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub DeleteApplications()
        ' Nothing happens with no selection, but the controls are still re-enabled at the end.
        If DgvApplications.SelectedRows.Count > 0 Then
            Try
                Dim dependentDTs As Integer = 0
                Dim dependentTS As Integer = 0
                For Each dataGridViewRow As DataGridViewRow In DgvApplications.SelectedRows
                    ' The dependency counts are summed over the whole selection, so one referenced
                    ' application blocks the entire batch before any confirmation is asked.
                    dependentDTs += Integer.Parse(dataGridViewRow.Cells("DependentDTs").Value)
                    dependentTS += Integer.Parse(dataGridViewRow.Cells("DependentTS").Value)
                Next
                If dependentDTs > 0 OrElse dependentTS > 0 Then
                    MessageBox.Show("Some application(s) are referenced as a dependency of another application or in Task Sequences.", "Unable to delete application", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Return
                End If
                If MessageBox.Show("Are you sure you want to delete all the selected applications?", "Delete Applications", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    Me.Cursor = Cursors.WaitCursor
                    ChangeUIState(False)
                    Dim frmProgress = New FrmProgress("Deleting application: ", DgvApplications.SelectedRows.Count)
                    Dim idx As Integer = 0
                    frmProgress.Show()
                    Dim selectedRows As List(Of DataGridViewRow) = New List(Of DataGridViewRow)()
                    For Each dataGridViewRow As DataGridViewRow In DgvApplications.SelectedRows
                        selectedRows.Add(dataGridViewRow)
                    Next
                    For Each dataGridViewRow As DataGridViewRow In selectedRows
                        Try
                            ' The counter only advances after a successful delete. If two of five
                            ' deletes fail, the progress form ends at 3 of 5.
                            frmProgress.UpdateStatus(dataGridViewRow.Cells("Title").Value, idx)
                            Dim app As Application = dataGridViewRow.Cells("AppObj").Value
                            _sccmHlp.DeleteApplication(app.Scope, app.Name)
                            idx += 1
                            frmProgress.UpdateStatus(dataGridViewRow.Cells("Title").Value, idx)
                            ' The row is removed only after the server delete succeeds, so failed
                            ' applications stay listed and selected.
                            DgvApplications.Rows.Remove(dataGridViewRow)
                        Catch ex As Exception
                            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    Next
                    frmProgress.Close()
                    Me.Cursor = Cursors.Default
                End If
            Catch ex As Exception
                MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
        ' Runs on every path, including cancel and the dependency warning.
        ChangeUIState(True)
    End Sub

    Private Sub DeleteDeployments()
        If DgvApplications.SelectedRows.Count > 0 Then
            If MessageBox.Show("Are you sure you want to delete all deployments for the selected applications?", "Delete Deployments", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Me.Cursor = Cursors.WaitCursor
                ChangeUIState(False)
                Dim frmProgress = New FrmProgress("Deleting deployment: ", DgvApplications.SelectedRows.Count)
                Dim idx As Integer = 0
                frmProgress.Show()
                For Each dataGridViewRow As DataGridViewRow In DgvApplications.SelectedRows
                    Try
                        frmProgress.UpdateStatus(dataGridViewRow.Cells("Title").Value, idx)
                        Dim app As Application = dataGridViewRow.Cells("AppObj").Value
                        ' The helper returns how many deployments it removed, and that count is
                        ' subtracted from the cached grid value instead of reloading.
                        Dim res As Integer = _sccmHlp.DeleteDeployments(app.Scope, app.Name)
                        ' Clamped so the cell never shows a negative count. A row showing 2 with a
                        ' result of 3 becomes 0, not -1.
                        dataGridViewRow.Cells("Deployments").Value = Math.Max(0, (dataGridViewRow.Cells("Deployments").Value - res))
                        idx += 1
                        frmProgress.UpdateStatus(dataGridViewRow.Cells("Title").Value, idx)
                    Catch ex As Exception
                        MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End Try
                Next
                frmProgress.Close()
                Me.Cursor = Cursors.Default
            End If
        End If
        ChangeUIState(True)
    End Sub

    Private Sub ExtractContent()
        Try
            Me.Cursor = Cursors.WaitCursor
            ChangeUIState(False)

            ' Extraction works on exactly one row. The button state enforces this too, but the
            ' check is repeated here.
            If DgvApplications.SelectedRows.Count = 1 Then
                Dim dgvRow As DataGridViewRow = DgvApplications.SelectedRows(0)
                Logger.Write($"Extracting content of {dgvRow.Cells("Publisher").Value} {dgvRow.Cells("Title").Value}", Logger.Severity.Information)
                Dim dialog As FolderBrowserDialog = New FolderBrowserDialog()
                If dialog.ShowDialog() = DialogResult.OK Then
                    Dim app As Application = dgvRow.Cells("AppObj").Value
                    ' Only the first content location of the first deployment type is used. An
                    ' application with none throws here, and the outer catch logs it.
                    Dim sourcePath As String = app.DeploymentTypes(0).Installer.Contents(0).Location
                    Dim sourceDirectoryInfo As DirectoryInfo = New DirectoryInfo(sourcePath)
                    If sourceDirectoryInfo.Exists Then
                        Logger.Write($"Copying file from {sourceDirectoryInfo.FullName} to {dialog.SelectedPath}", Logger.Severity.Information)

                        ' GetFiles returns only the top-level files, so subfolders of the source
                        ' are not copied.
                        Dim files() As FileInfo = sourceDirectoryInfo.GetFiles()
                        Dim fileInfo As FileInfo

                        For Each fileInfo In files
                            ' CopyTo without the overwrite flag throws if the target already holds
                            ' a file of that name. The outer catch then logs it and skips the
                            ' remaining files and the Explorer window.
                            fileInfo.CopyTo(Path.Combine(dialog.SelectedPath, fileInfo.Name))
                        Next fileInfo
                        Process.Start("explorer.exe", dialog.SelectedPath)
                    Else
                        MessageBox.Show($"{sourcePath} does not exist.", "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    End If
                End If
            Else
                MessageBox.Show("Select one and only one application.", "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            ' Failures here are only logged; unlike the other actions, no message box is shown.
            Logger.WriteException("while extracting a package from SCCM", ex, Logger.Severity.Errors, "")
        End Try
        Me.Cursor = Cursors.Default
        ChangeUIState(True)
    End Sub

    Private Sub ReloadApplications()
        ChangeUIState(False)
        Me.Cursor = Cursors.WaitCursor
        ' The grid is cleared before the query, so a failed query leaves it empty.
        DgvApplications.Rows.Clear()
        ChangeLabelState(True)
        Try
            Dim apps As List(Of AppManWrapper) = _sccmHlp.GetApplicationList()
            For Each _app As AppManWrapper In apps
                Try
                    Dim app = CType(_app.InnerAppManObject, Application)
                    ' Applications with no deployment type, or whose first installer is not a
                    ' ScriptInstaller, throw on this line. The empty catch below then skips them
                    ' without notice.
                    If (CType(app.DeploymentTypes(0).Installer, ScriptInstaller).InstallCommandLine.StartsWith("RallaTix-ScriptRunner.exe", StringComparison.InvariantCultureIgnoreCase)) Then
                        Dim rowIdx = DgvApplications.Rows.Add()
                        DgvApplications.Rows(rowIdx).Cells("Publisher").Value = app.Publisher
                        DgvApplications.Rows(rowIdx).Cells("Title").Value = app.Title
                        DgvApplications.Rows(rowIdx).Cells("Version").Value = app.SoftwareVersion
                        DgvApplications.Rows(rowIdx).Cells("Deployments").Value = _app.InnerResultObject.PropertyList("NumberOfDeployments")
                        DgvApplications.Rows(rowIdx).Cells("DependencyOf").Value = _sccmHlp.GetDependencyCount(app)
                        DgvApplications.Rows(rowIdx).Cells("DependentDTs").Value = _app.InnerResultObject.PropertyList("NumberOfDependentDTs")
                        DgvApplications.Rows(rowIdx).Cells("DependentTS").Value = _app.InnerResultObject.PropertyList("NumberOfDependentTS")
                        DgvApplications.Rows(rowIdx).Cells("ReleaseDate").Value = app.ReleaseDate
                        DgvApplications.Rows(rowIdx).Cells("AppObj").Value = app
                    End If
                Catch
                End Try
            Next
            ' Sorted once after all rows are added; new rows are not kept in order otherwise.
            DgvApplications.Sort(DgvApplications.Columns("Publisher"), System.ComponentModel.ListSortDirection.Ascending)
        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ChangeUIState(True)
        ChangeLabelState(False)
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Called on every selection change. It only updates the three action buttons from the
    ''' selection count and leaves the grid, reload and close controls alone.
    ''' </summary>
    Private Sub ChangeUIState()
        BtnExtractContent.Enabled = DgvApplications.SelectedRows.Count = 1
        BtnDeleteDeployments.Enabled = DgvApplications.SelectedRows.Count > 0
        BtnDeleteApplications.Enabled = DgvApplications.SelectedRows.Count > 0
    End Sub

    ''' <summary>
    ''' A False argument disables everything. A True argument enables the grid, reload and close
    ''' controls, and enables each action button only when the selection suits it: one row for
    ''' extract, at least one for the deletes.
    ''' </summary>
    Private Sub ChangeUIState(isEnabled As Boolean)
        DgvApplications.Enabled = isEnabled
        BtnReloadApplications.Enabled = isEnabled
        BtnExtractContent.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count = 1
        BtnDeleteDeployments.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count > 0
        BtnDeleteApplications.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count > 0
        BtnClose.Enabled = isEnabled
    End Sub

    Private Sub ChangeLabelState(isVisible As Boolean)
        Try
            Dim gridSize = DgvApplications.Size
            Dim lblSize = LblLoadingData.Size
            ' Centers the label over the grid. For a 600x400 grid and a 200x20 label it is placed
            ' at (200, 190). The "/" gives a Double that is converted back to an integer for
            ' Point.
            LblLoadingData.Location = New Point((gridSize.Width - lblSize.Width) / 2, (gridSize.Height - lblSize.Height) / 2)
            LblLoadingData.Visible = isVisible
            LblLoadingData.Refresh()
        Catch
            'Nothing to catch as we tried to set the position when the windows is hidden.
        End Try
    End Sub

#End Region

#Region "UI Events"

    Private Sub BtnReloadApplications_Click(sender As Object, e As EventArgs) Handles BtnReloadApplications.Click
        ReloadApplications()
    End Sub

    Private Sub BtnExtractContent_Click(sender As Object, e As EventArgs) Handles BtnExtractContent.Click
        ExtractContent()
    End Sub

    Private Sub BtnDeleteDeployments_Click(sender As Object, e As EventArgs) Handles BtnDeleteDeployments.Click
        DeleteDeployments()
    End Sub

    Private Sub BtnDeleteApplications_Click(sender As Object, e As EventArgs) Handles BtnDeleteApplications.Click
        DeleteApplications()
    End Sub

    Private Sub BtnClose_Click(sender As Object, e As EventArgs) Handles BtnClose.Click
        ' Setting DialogResult closes the form when it is shown modally and returns OK to the
        ' caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub DgvApplications_SelectionChanged(sender As Object, e As EventArgs) Handles DgvApplications.SelectionChanged
        ChangeUIState()
    End Sub

    Private Sub lnk_MoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnk_MoreInfo.LinkClicked
        Try
            Dim target As String = "https://www.vendor.example/how-to-delete-applications-created-in-configmgr"
            ' Opens the link through the shell's default handler, and any failure is reported in a
            ' message box.
            Process.Start(target)
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

    Private Sub FrmSccmAppManager_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        Try
            ' Shows the loading label before Connect runs, because the connection call blocks the
            ' UI thread. ReloadApplications hides the label again at the end.
            ChangeLabelState(True)
            Connect()
            ReloadApplications()
        Catch ex As Exception
            ' Connect and ReloadApplications catch their own exceptions, so this message and the
            ' close happen only for errors that get past those handlers.
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Me.Close()
        End Try
    End Sub
End Class
