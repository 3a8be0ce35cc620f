' Lets the user tick ESP profiles in a grid dialog and returns the ticked profile ids through
' SelectedEsp when the dialog closes with OK. The constructor copies preselected ids into
' SelectedEsp and builds an IntuneServer from the tenant's authentication settings. When the form
' is shown, InitializeEnrollmentStatusPages fetches the profiles through GetAllEsp, which connects
' before refreshing, and DisplayEsp binds them to DgvEsp. The Refresh button forces a new fetch,
' and DisplayEsp then keeps the ticks already in the grid. Space and double-click toggle the
' checkbox column, which DisplayEsp names IsSelected.
Imports CyraTia
Imports AlroRex.Intune
Imports TordeNia.Intune

Namespace ObmeRen
Public Class FrmIntuneEnrollmentStatusPageSelector

#Region " Construction "

    Public Sub New(target As String, selectedEsp As List(Of String), tenant As Tenant, webProxy As Net.IWebProxy)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Target = target

        ' The server is built once here and shared by GetAllEsp and BtnRefresh_Click, configured
        ' with the given proxy.
        _IntuneSrv = IntuneServerBuilder.Create(tenant.AuthenticationSettings).WithInternetProxy(webProxy).BuildWithoutContentUploadCapability(False)
        _AuthenticationSettings = tenant.AuthenticationSettings

        ' These preselected ids give the initial ticks, because DisplayEsp reads SelectedEsp while
        ' the grid is still empty.
        If selectedEsp.Any Then
            For Each esp In selectedEsp
                Me.SelectedEsp.Add(esp)
            Next
        End If
    End Sub

#End Region

#Region " Properties "

    Private ReadOnly Property AuthenticationSettings As TenantAuth

    Private Property AllEsp As New List(Of DeviceEnrollmentConfiguration)

    Private ReadOnly Property IntuneSrv As IntuneServer

    Public ReadOnly Property SelectedEsp As New List(Of String)

    Public Property Target As String = String.Empty

#End Region

#Region " Event handling "

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        DialogResult = DialogResult.Cancel

    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click

        ' SelectedEsp is rebuilt from the grid, so only rows ticked now are returned; a row whose
        ' cells cannot be read is skipped.
        SelectedEsp.Clear()

        For Each row As DataGridViewRow In DgvEsp.Rows
            Try

                If CType(row.Cells("IsSelected"), DataGridViewCheckBoxCell).Value = True Then
                    SelectedEsp.Add(row.Cells("Id").Value)
                End If

            Catch
            End Try
        Next

        ' Setting DialogResult closes a modally shown form and reports OK to the caller, which can
        ' then read SelectedEsp.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub DgvEsp_KeyPress(sender As Object, e As KeyPressEventArgs) Handles DgvEsp.KeyPress

        Try

            If e.KeyChar = ChrW(Keys.Space) Then

                ' Space toggles every selected row, not just the current cell.
                For Each row As DataGridViewRow In DgvEsp.SelectedRows
                    Try

                        Dim cell = CType(row.Cells("IsSelected"), DataGridViewCheckBoxCell)

                        ' Both the stored value and the editing formatted value are flipped so the
                        ' checkbox shows the new state even while the cell is being edited.
                        cell.Value = Not cell.Value
                        cell.EditingCellFormattedValue = Not cell.EditingCellFormattedValue

                    Catch
                    End Try
                Next

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    Private Sub DgvEsp_MouseDoubleClick(sender As Object, e As MouseEventArgs) Handles DgvEsp.MouseDoubleClick

        Try

            Dim hti = DgvEsp.HitTest(e.X, e.Y)

            ' HitTest gives RowIndex -1 for the header or empty space, so those double-clicks do
            ' nothing.
            If hti.RowIndex <> -1 Then

                Dim cell = CType(DgvEsp.Rows(hti.RowIndex).Cells("IsSelected"), DataGridViewCheckBoxCell)

                cell.Value = Not cell.Value
                cell.EditingCellFormattedValue = Not cell.EditingCellFormattedValue

            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

#End Region

#Region " Methods & Functions "

    Private Sub DisplayEsp()

        Dim table As New DataTable
        table.Columns.Add("Selected", GetType(Boolean))
        table.Columns.Add("Id", GetType(String))
        table.Columns.Add("Profile Name", GetType(String))
        table.Columns.Add("App Count", GetType(Integer))
        table.Rows.Clear()

        Cursor = Cursors.WaitCursor

        ' A refresh keeps the ticks already in the grid, so unsaved changes are not lost.
        Dim tickedIds As List(Of String) = SelectedEsp
        ' An empty grid means the first load, so ticks come from SelectedEsp; otherwise they are
        ' read from the grid. Example: with ids A and B passed in and B unticked by the user, a
        ' refresh shows only A ticked.
        If DgvEsp.Rows.Count > 0 Then
            tickedIds = New List(Of String)
            For Each row As DataGridViewRow In DgvEsp.Rows
                If CBool(row.Cells("IsSelected").Value) Then
                    tickedIds.Add(CStr(row.Cells("Id").Value))
                End If
            Next
        End If

        For Each esp In AllEsp
            ' App Count is the number of selectedMobileAppIds on each profile.
            table.Rows.Add(tickedIds.Contains(esp.id), esp.id, esp.displayName, esp.selectedMobileAppIds.Count)
        Next

        DgvEsp.DataSource = table
        DgvEsp.Columns(0).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        ' The handlers and BtnOk_Click find the checkbox cell by the name IsSelected, so this
        ' rename must stay; the Id column is hidden but still read by name.
        DgvEsp.Columns(0).Name = "IsSelected"
        DgvEsp.Columns(1).Visible = False
        DgvEsp.Columns(2).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
        ' Only the checkbox column stays editable.
        DgvEsp.Columns(2).ReadOnly = True
        DgvEsp.Columns(3).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
        DgvEsp.Columns(3).ReadOnly = True

        Cursor = Cursors.Default
        LblWaiting.Visible = False
        BtnRefresh.Enabled = True
    End Sub

    Private Sub FrmIntuneAppCategorySelector_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        LblTitle.Text = String.Format("Showing ESP for {0}", Target)
        ' False means profiles are fetched only if none are loaded yet.
        InitializeEnrollmentStatusPages(False)
    End Sub

    Private Sub lnkLbl_MoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLbl_MoreInfo.LinkClicked
        Dim url As String = "https://vendor.example/ui-doc-manage-esp"
        StartNewProcess(url)
    End Sub

    ''' <summary>
    ''' A failure to open the address is shown in a message box instead of being thrown.
    ''' </summary>
    Private Sub StartNewProcess(ByRef url As String)
        Try
            System.Diagnostics.Process.Start(url)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

#End Region

#Region " Async "

    Private Async Sub BtnRefresh_Click(sender As Object, e As EventArgs) Handles BtnRefresh.Click

        Try

            ' After the server's list is refreshed, passing True makes
            ' InitializeEnrollmentStatusPages fetch through GetAllEsp again and redraw the grid.
            Await IntuneSrv.RefreshEspProfilesAsync()
            InitializeEnrollmentStatusPages(True)

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

        Cursor = Cursors.Default

    End Sub

    Private Async Function GetAllEsp() As Task

        ' The connection uses the stored tenant settings and is made before the profiles are
        ' refreshed; AllEsp is then replaced by the server's EspProfiles.
        IntuneSrv.ConnectAndGetRoles(AuthenticationSettings)
        Await IntuneSrv.RefreshEspProfilesAsync()

        AllEsp = IntuneSrv.EspProfiles

    End Function

    ''' <summary>
    ''' As an Async Sub it returns to its caller at the first Await; DisplayEsp resets LblWaiting,
    ''' the cursor and BtnRefresh once the profiles are bound.
    ''' </summary>
    Private Async Sub InitializeEnrollmentStatusPages(Optional refresh As Boolean = False)

        LblWaiting.Visible = True
        Cursor = Cursors.WaitCursor

        Try

            ' Otherwise the already loaded AllEsp is shown again without a server call.
            If (Not AllEsp.Any()) OrElse refresh Then
                Await GetAllEsp()
            End If

        Catch
            MessageBox.Show(My.Resources.Err_GetEspProfiles, "Error while querying for ESP", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1, CType(0, MessageBoxOptions), "https://vendor.example/custom-options-available-for-third-party-updates-and-applications#Manage-ESP")
            Cursor = Cursors.Default
            ' A failed fetch ends the dialog with Cancel, and DisplayEsp still runs afterwards
            ' with whatever AllEsp holds.
            DialogResult = DialogResult.Cancel
        End Try

        DisplayEsp()

    End Sub

#End Region

End Class
End Namespace
