' A form that lists the members of one group, taking a server object, group name and group id when
' it is built. When the form is first shown, a background thread clears the grid, asks the server
' for the group's members and adds one row per member with its display name, then updates the
' count label. Close stays disabled while this runs.
Imports AlroRex.Intune
Imports VellaRix

Public Class FrmAzureGroupMembersDisplayer

    ''' <summary>
    ''' Backed by the text box, so it can only be set after InitializeComponent has created the
    ''' controls.
    ''' </summary>
    Private Property GroupName As String
        Get
            Return TxtBxGroupName.Text
        End Get
        Set(value As String)
            TxtBxGroupName.Text = value
        End Set
    End Property

    Private Property GroupId As String = String.Empty

    Private _displayMembersThread As Threading.Thread

    Private Property IntuneSrv As IntuneServer = Nothing

    Public Sub New(intuneSrv As IntuneServer, groupName As String, groupId As String)
        InitializeComponent()
        Me.GroupName = groupName
        Me.GroupId = groupId
        Me.IntuneSrv = intuneSrv
    End Sub
    Private Sub DisplayMembers()
        ' Only the control updates are invoked on the UI thread; the service call runs on this
        ' worker thread, so the form keeps answering while it loads. Shown ensures the handle
        ' Invoke needs exists.
        Me.Invoke(Sub()
                      BtnClose.Enabled = False
                      LblCount.Text = $"Count: N/A"
                      DgvMembers.Rows.Clear()
                  End Sub)
        Try
            Dim members = IntuneSrv.GetGroupMembers(GroupID)
            Me.Invoke(Sub()
                          Dim count = 0
                          For Each member In members
                              ' Rows.Add returns the new row's index, which is used to reach its
                              ' name cell.
                              count = DgvMembers.Rows.Add()
                              DgvMembers.Rows(count).Cells("memberName").Value = member.displayName
                          Next
                          LblCount.Text = $"Count: {DgvMembers.Rows.Count}"
                      End Sub)
        Catch ex As Exception
            ' On failure the error is only logged, so the grid stays empty and the count keeps
            ' showing N/A.
            Logger.Write($"An error occurred while showing the group members: {ex.Message}", Logger.Severity.Errors)
        End Try
        ' Runs after both success and a logged failure, so Close is re-enabled either way.
        Me.Invoke(Sub() BtnClose.Enabled = True)
    End Sub

    Private Sub FrmAzureGroupMembersDisplayer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        _displayMembersThread = New Threading.Thread(AddressOf DisplayMembers)
        _displayMembersThread.Start()
    End Sub
End Class
