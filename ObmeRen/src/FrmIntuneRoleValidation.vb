' Shows a dialog listing Intune role states as rows of a table bound through BindingSource1, each
' row holding a status image, the role name and a description read from resources. The constructor
' must add the table to the data set and point the binding source at it before columns are defined
' and rows filled, since both later steps work on that table. Errors while filling are logged and
' shown in a message box rather than thrown.
Imports VellaRix
Imports TordeNia
Imports System.Text
Imports System.Security.Cryptography
Imports System.ServiceProcess
Imports CalteVan
Imports BeldaVia
Imports TorvaDex
Imports TordeNia.Intune

Namespace ObmeRen
Public Class FrmIntuneRoleValidation
    ReadOnly _roleStates As List(Of IntuneRoleState)
    ReadOnly _intuneRoleStateTable As DataTable

    '''<summary>
    '''Initialize the Form
    '''</summary>
    Public Sub New(roleStates As List(Of IntuneRoleState))

        InitializeComponent()
        _roleStates = roleStates
        ' Tables.Add creates and registers the table; setting DataMember to its name binds
        ' BindingSource1 to it.
        _intuneRoleStateTable = Me.DataSet1.Tables.Add("IntuneRoleState")
        Me.BindingSource1.DataMember = _intuneRoleStateTable.TableName

        InitDataTable()
        PopulateDataTable(roleStates)

    End Sub

    '''<summary>
    '''Define columns in table
    '''</summary>
    Private Sub InitDataTable()

        'Define columns for "RoleValidationBox"
        _intuneRoleStateTable.Columns.Clear()
        _intuneRoleStateTable.Columns.Add("RoleState", GetType(Image))
        _intuneRoleStateTable.Columns.Add("RoleName", GetType(String))
        _intuneRoleStateTable.Columns.Add("RoleDescription", GetType(String))

    End Sub

    '''<summary>
    '''Populate Table with Data
    '''</summary>
    Private Sub PopulateDataTable(roleStates As List(Of IntuneRoleState))

        Try
            ' Clear removes old rows but keeps the columns set by InitDataTable.
            _intuneRoleStateTable.Clear()

            For Each role As IntuneRoleState In roleStates
                ' Unneeded roles take one of two shared resource texts, chosen by whether they are
                ' over-privileged; otherwise the role name itself is the resource key, so each
                ' needed role needs a matching entry.
                Dim ItemDescription As String = My.Resources.ResourceManager.GetString(If(role.IsUnneeded, If(role.IsOverPrivileged, "OverPrivileged_Permission", "Unneeded_Permission"), role.RoleName))

                ' Advice is appended only when another listed role with the recommended name is
                ' present; the name is joined straight onto the resource text with no separator.
                If role.IsOverPrivileged AndAlso roleStates.Exists(Function(r) r.IsPresent AndAlso r.RoleName = role.RecommendedRole) Then
                    ItemDescription = $"{ItemDescription}{role.RecommendedRole} instead. Once you validate {role.RecommendedRole} is in place you can remove {role.RoleName}."
                End If

                Dim row As DataRow = _intuneRoleStateTable.NewRow()
                ' Image index is 0 when absent, 1 when present but over-privileged or unneeded, 2
                ' when present and neither.
                Dim idx As Integer = 0

                If role.IsPresent Then
                    If role.IsOverPrivileged OrElse role.IsUnneeded Then
                        idx = 1
                    Else
                        idx = 2
                    End If
                End If

                row("RoleState") = ImageList1.Images.Item(idx)
                row("RoleName") = role.RoleName
                row("RoleDescription") = ItemDescription

                _intuneRoleStateTable.Rows.Add(row)
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while gathering Intune connection state: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click

        ' Setting DialogResult closes a modally shown form and returns OK to its caller.
        DialogResult = DialogResult.OK

    End Sub

    Private Sub link_IntuneAuthenticationMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_IntuneAuthenticationMoreInfo.LinkClicked

        FrmSettings.StartNewProcess("https://vendor.example/ui-doc-intune-authentication")

    End Sub
End Class
End Namespace
