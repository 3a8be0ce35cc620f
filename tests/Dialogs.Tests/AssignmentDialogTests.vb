Imports AlroRex.Intune
Imports DraviRix
Imports TordeNia.Intune

''' <summary>
''' The Intune assignment dialogs of DraviRix, opened as FrmManageAssignments opens them.
''' </summary>
Public Class AssignmentDialogTests

    Private Shared Function Settings(start As Date, deadline As Date) As mobileAppAssignmentSettings
        Return New mobileAppAssignmentSettings With {
            .installTimeSettings = New mobileAppAssignmentSettingsInstallTimeSettings With {.startDateTime = start, .deadlineDateTime = deadline},
            .restartSettings = New mobileAppAssignmentSettingsRestartSettings With {.gracePeriodInMinutes = 1440, .countdownDisplayBeforeRestartInMinutes = 15}
        }
    End Function

    <Fact>
    Public Sub AssignmentEditorReturnsTheEditedRestartAndInstallTimes()
        Dim start = Date.Today.AddDays(2).AddHours(8)
        Dim deadline = start.AddDays(3)
        Using editor As New FrmAssignmentEditor(Settings(start, deadline), False, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe)
            editor.Show()
            Find(Of NumericUpDown)(editor, "NupGracePeriod").Value = 600
            Find(Of CheckBox)(editor, "ChkBxSnooze").Checked = True
            Find(Of NumericUpDown)(editor, "NupSnooze").Value = 60
            Find(Of Button)(editor, "BtnOk").PerformClick()

            Assert.Equal(DialogResult.OK, editor.DialogResult)
            Dim picked = editor.AssignmentSettings
            Assert.Equal(600, picked.restartSettings.gracePeriodInMinutes)
            Assert.Equal(15, picked.restartSettings.countdownDisplayBeforeRestartInMinutes)
            Assert.Equal(60, picked.restartSettings.restartNotificationSnoozeDurationInMinutes)
            Assert.Equal(start, picked.installTimeSettings.startDateTime.Value)
            Assert.Equal(deadline, picked.installTimeSettings.deadlineDateTime.Value)
        End Using
    End Sub

    <Fact>
    Public Sub AssignmentEditorKeepsAPastDeadline()
        Dim start = Date.Today.AddDays(-3).AddHours(8)
        Dim deadline = start.AddDays(1)
        Using editor As New FrmAssignmentEditor(Settings(start, deadline), False, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe)
            editor.Show()
            Find(Of Button)(editor, "BtnOk").PerformClick()

            Assert.Equal(DialogResult.OK, editor.DialogResult)
            Assert.Equal(start, editor.AssignmentSettings.installTimeSettings.startDateTime.Value)
            Assert.Equal(deadline, editor.AssignmentSettings.installTimeSettings.deadlineDateTime.Value)
        End Using
    End Sub

    <Fact>
    Public Sub AssignmentEditorRefusesADeadlineWithoutAnAvailabilityDate()
        Dim start = Date.Today.AddDays(2)
        Using editor As New FrmAssignmentEditor(Settings(start, start.AddDays(1)), False, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe)
            editor.Show()
            Find(Of DateTimePicker)(editor, "DtAvailability").Checked = False

            Dim messages = AnswerMessageBoxes(Sub() Find(Of Button)(editor, "BtnOk").PerformClick(), DialogResult.OK)

            Assert.Equal({"Installation deadline date must be after availability date."}, messages)
            Assert.NotEqual(DialogResult.OK, editor.DialogResult)
        End Using
    End Sub

    ''' <summary>
    ''' The group selector lists the tenant's groups from Graph (a listener on this machine stands in for it; the
    ''' app-only sign-in is taken as done) and returns the groups and built-in targets that were ticked.
    ''' </summary>
    <Fact>
    Public Sub GroupSelectorReturnsThePickedGroupAndAllDevices()
        Dim requested As New List(Of String)
        Using graph As New LoopbackGraph(
            Function(context)
                requested.Add(Uri.UnescapeDataString(context.Request.Url.PathAndQuery))
                Return "{""value"":[" &
                    "{""id"":""g-fin"",""displayName"":""Finance"",""description"":""Finance team"",""mailEnabled"":false,""securityEnabled"":true,""groupTypes"":[]}," &
                    "{""id"":""g-hr"",""displayName"":""HR"",""description"":""People"",""mailEnabled"":false,""securityEnabled"":true,""groupTypes"":[]}," &
                    "{""id"":""au-1"",""@odata.type"":""#microsoft.graph.administrativeUnit"",""displayName"":""Unit""}]}"
            End Function)
            Dim server = IntuneServerBuilder.Create(New TenantAuth With {.GraphBaseUrl = graph.Url & "/beta"}).BuildWithoutContentUploadCapability(False)
            server.IntuneProxy.AuthHeaderExpirationDate = DateTime.UtcNow.AddHours(1)
            Dim alreadyAssigned As New List(Of MobileAppAssignment) From {
                New MobileAppAssignment With {.target = New deviceAndAppManagementAssignmentTarget With {.groupId = "g-hr"}}}

            Using selector As New FrmAzureGroupSelector(server, alreadyAssigned)
                selector.Show()
                Dim groups = Find(Of DataGridView)(selector, "DgvAzureGroups")
                Assert.True(WaitFor(Function() groups.Rows.Count > 0))

                ' HR is assigned already and the administrative unit is no group: only Finance is offered.
                Assert.Equal({"Finance"}, groups.Rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("GroupName").Value)))
                groups.Rows(0).Cells("Selected").Value = True
                selector.IsAllDevicesSelected = True
                Find(Of Button)(selector, "BtnOk").PerformClick()

                Assert.Equal(DialogResult.OK, selector.DialogResult)
                Assert.Equal({"g-fin"}, selector.SelectedGroups.Select(Function(g) g.id))
                Assert.True(selector.IsAllDevicesSelected)
                Assert.False(selector.IsAllUserSelected)
            End Using
            Assert.StartsWith("/beta/groups", requested.First())
        End Using
    End Sub

    ''' <summary>A group ticked and then hidden by the name filter stays ticked through Reload and is returned on Ok.</summary>
    <Fact>
    Public Sub GroupSelectorKeepsATickedGroupThatTheFilterHides()
        Using graph As New LoopbackGraph(
            Function(context) "{""value"":[" &
                "{""id"":""g-fin"",""displayName"":""Finance"",""description"":""Finance team"",""mailEnabled"":false,""securityEnabled"":true,""groupTypes"":[]}," &
                "{""id"":""g-pay"",""displayName"":""Payroll"",""description"":""Pay"",""mailEnabled"":false,""securityEnabled"":true,""groupTypes"":[]}]}")
            Dim server = IntuneServerBuilder.Create(New TenantAuth With {.GraphBaseUrl = graph.Url & "/beta"}).BuildWithoutContentUploadCapability(False)
            server.IntuneProxy.AuthHeaderExpirationDate = DateTime.UtcNow.AddHours(1)

            Using selector As New FrmAzureGroupSelector(server, New List(Of MobileAppAssignment))
                selector.Show()
                Dim groups = Find(Of DataGridView)(selector, "DgvAzureGroups")
                Assert.True(WaitFor(Function() groups.Rows.Count = 2))
                groups.Rows(0).Cells("Selected").Value = True
                Find(Of TextBox)(selector, "TxtBxNameFilter").Text = "Pay"
                Assert.Equal(1, groups.Rows.Count)
                Find(Of Button)(selector, "BtnReload").PerformClick()
                Find(Of Button)(selector, "BtnOk").PerformClick()

                Assert.Equal({"g-fin"}, selector.SelectedGroups.Select(Function(g) g.id))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The members form answers while Graph is still busy with the group's members: the close button stays off
    ''' until they arrive, then the form lists one row a member and the count.
    ''' </summary>
    <Fact>
    Public Sub GroupMembersLoadWhileTheFormKeepsAnswering()
        Using reply As New Threading.ManualResetEventSlim(False), asked As New Threading.ManualResetEventSlim(False)
            Using graph As New LoopbackGraph(
                Function(context)
                    asked.Set()
                    reply.Wait(TimeSpan.FromSeconds(10))
                    Return "{""value"":[" &
                        "{""id"":""u-1"",""@odata.type"":""#microsoft.graph.user"",""displayName"":""Ann""}," &
                        "{""id"":""d-1"",""@odata.type"":""#microsoft.graph.device"",""displayName"":""PC-7""}]}"
                End Function)
                Dim server = IntuneServerBuilder.Create(New TenantAuth With {.GraphBaseUrl = graph.Url & "/beta"}).BuildWithoutContentUploadCapability(False)
                server.IntuneProxy.AuthHeaderExpirationDate = DateTime.UtcNow.AddHours(1)

                Using members As New FrmAzureGroupMembersDisplayer(server, "Finance", "g-fin")
                    members.Show()
                    Dim close = Find(Of Button)(members, "BtnClose")
                    ' The UI thread is free while Graph has not answered yet.
                    Assert.True(WaitFor(Function() asked.IsSet))
                    Assert.False(close.Enabled)
                    reply.Set()

                    Assert.True(WaitFor(Function() close.Enabled))
                    Dim rows = Find(Of DataGridView)(members, "DgvMembers").Rows
                    Assert.Equal({"Ann", "PC-7"}, rows.Cast(Of DataGridViewRow)().Select(Function(r) CStr(r.Cells("memberName").Value)))
                    Assert.Equal("Count: 2", Find(Of Label)(members, "LblCount").Text)
                End Using
            End Using
        End Using
    End Sub

End Class
