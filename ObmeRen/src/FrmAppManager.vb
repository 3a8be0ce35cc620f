' Windows Forms window that lists a tenant's Win32 line-of-business apps from Intune in a grid,
' together with per-app install counts, and lets the user act on one row or many. On Shown,
' Connect checks the signed-in roles. GetReportResult then fetches the app list and the status
' report at the same time, DisplayApplications fills the in-memory DataTable behind
' BindingSource1, and ApplyFilter narrows the view from the two combo boxes. Right-clicks build
' either a column chooser or an app menu whose item Tags CtxMnuApps_ItemClicked dispatches to the
' assignment, ESP, delivery optimization, deletion and extraction actions. These actions share the
' IntuneServer instance and the per-tenant package encryption info loaded in the constructor, and
' they disable controls with ChangeUIState and show a centered waiting label until they finish.
Imports System.ComponentModel
Imports System.Net
Imports AlroRex.Intune
Imports DraviRix
Imports VellaRix
Imports TordeNia.Intune
Imports CalteVan.View
Imports CalteVan.ViewModel.Intune
Imports CalteVan.Wrapper.Interfaces

Namespace ObmeRen
Partial Public Class FrmAppManager

    ''' <summary>
    ''' Tag of the Default View item in the column chooser. ProcessContextMenuRequest compares
    ''' against it to tell that item apart from the other items, whose tags are column names.
    ''' </summary>
    Private Const DEFAULT_VIEW As String = "DefaultView"

    Private _appExpendedInfoThread As Threading.Thread = Nothing

    ''' <summary>
    ''' Backing table for the grid. The grid's bound items are DataRowViews of this table, so row
    ''' edits and BindingSource1 filters show in DgvApplications without a reload.
    ''' </summary>
    Private _intuneObjTable As DataTable
    ''' <summary>
    ''' Repository of the stored per-tenant package encryption info. It is read once in the
    ''' constructor and written back after app deletions.
    ''' </summary>
    Private ReadOnly encryptionInfoRepo As TenantEncryptionInfoCollectionRepository = TenantEncryptionInfoCollectionRepositoryFactory.GetInstance(True)
    Private _tenantEncryptionInfoCollection As TenantEncryptionInfoCollection
    ''' <summary>
    ''' Key and IV records for this tenant, looked up by app GUID. They decide whether Extract
    ''' Content is enabled and prefill or drive the extraction.
    ''' </summary>
    Private encryptionInfos As PackageEncryptionInfoCollection
    Private ReadOnly _subFormFactory As CalteVan.DI.ISubFormFactory

    ''' <summary>
    ''' Builds the table and the default column view before anything else reads DgvApplications
    ''' columns, then stores the settings, creates the IntuneServer and report provider, and loads
    ''' the encryption info. No data is fetched here; the first query runs from the Shown event.
    ''' </summary>
    Public Sub New(tenant As Tenant, graphItemsPerPage As Integer, webProxy As IWebProxy, subFormFactory As CalteVan.DI.ISubFormFactory, Optional showAzureFilters As Boolean = False)

        ' This call is required by the designer.
        InitializeComponent()

        ' The new table is added to DataSet1 and its name is set as the binding member, so
        ' BindingSource1 exposes it; its columns are added right after.
        _intuneObjTable = DataSet1.Tables.Add("IntuneObjects")
        BindingSource1.DataMember = _intuneObjTable.TableName

        ' Initialize the data table and DataGridView
        InitializeDataTable()

        ' Column visibility is set by column name, so this must follow InitializeDataTable.
        SetViewToDefault()

        ' Add any initialization after the InitializeComponent() call.
        CmbBxSelectObjectType.SelectedIndex = 0

        ' Setting these indexes can raise SelectedIndexChanged and run ApplyFilter on the
        ' still-empty table. With both at 0 the grid starts on all object types and on the scope
        ' that keeps only apps carrying a Pmp id marker in their notes.
        CmbBxSelectScope.SelectedIndex = 0

        ShowAzureFilterState = showAzureFilters

        Me.GraphItemsPerPage = graphItemsPerPage

        _DisplayedTenant = tenant

        Me.WebProxy = webProxy

        _subFormFactory = subFormFactory

        ' Built from the tenant's authentication settings and proxy. The report provider below
        ' reuses its IntuneProxy, so this must come first.
        IntuneSrv = IntuneServerBuilder.Create(DisplayedTenant.AuthenticationSettings) _
            .WithInternetProxy(Me.WebProxy) _
            .BuildWithoutContentUploadCapability(True)

        ' Use IntuneServer.IntuneProxy to create a new IntuneReportProvider
        _reportProvider = IntuneReportProviderFactory.GetInstance().GetProvider(DisplayedTenant.AuthenticationSettings,
                                                                                IntuneSrv.IntuneProxy)

        ' Change form Title
        Me.Text = $"Intune Application Manager - {tenant.AuthenticationSettings.FriendlyName}"

        ' A failed load is logged and replaced by an empty collection, so the form still opens,
        ' but no app then offers Extract Content.
        Try
            _tenantEncryptionInfoCollection = encryptionInfoRepo.Load()
            ' GetItemOrCreateNew gives an entry for this tenant even when none has been stored
            ' yet.
            encryptionInfos = _tenantEncryptionInfoCollection.GetItemOrCreateNew(tenant.Id).PackageEncryptionInfos
        Catch eEncryptionInfoRepo As Exception
            Logger.WriteException("while loading Intune App encryption infos", eEncryptionInfoRepo)
            encryptionInfos = New PackageEncryptionInfoCollection
        End Try

    End Sub

    ''' <summary>
    ''' Set when closing starts. DisplayApplications checks it so that a query finishing after close
    ''' does not refill the table.
    ''' </summary>
    Private _formClosed As Boolean = False

    Private _reportProvider As IntuneReportProvider

    ''' <summary>
    ''' Set after deletions. Nothing in this file sets it back to False, so from then on every load
    ''' that goes through UseCache asks for fresh data.
    ''' </summary>
    Private _forceReload As Boolean
    ''' <summary>
    ''' False when a reload has been forced or when Alt is held at the moment the property is read.
    ''' For example, clicking Query with Alt held bypasses the cache for that one request.
    ''' </summary>
    Private ReadOnly Property UseCache As Boolean
        Get
            Return Not _forceReload AndAlso (Control.ModifierKeys And Keys.Alt) <> Keys.Alt
        End Get
    End Property

#Region "Initialization and Form Events"

    ''' <summary>
    ''' Async Sub so that the form is drawn before the connection starts; Connect catches its own
    ''' errors.
    ''' </summary>
    Private Async Sub FrmAppManager_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown

        Await Connect()

    End Sub

    ''' <summary>
    ''' The count columns are String because DisplayApplications writes "n/a" when the report has no
    ''' entry for an app. Dates and flags are typed so that ApplyFilter's expressions and the
    ''' export's date formatting can work on them.
    ''' </summary>
    Private Sub InitializeDataTable()

        _intuneObjTable.Columns.Clear()
        _intuneObjTable.Columns.Add("AppId", GetType(String))
        _intuneObjTable.Columns.Add("AppName", GetType(String))
        _intuneObjTable.Columns.Add("AppDescription", GetType(String))
        _intuneObjTable.Columns.Add("InstalledDeviceCount", GetType(String))
        _intuneObjTable.Columns.Add("FailedDeviceCount", GetType(String))
        _intuneObjTable.Columns.Add("PendingInstallDeviceCount", GetType(String))
        _intuneObjTable.Columns.Add("NotApplicableDeviceCount", GetType(String))
        _intuneObjTable.Columns.Add("NotInstalledDeviceCount", GetType(String))
        _intuneObjTable.Columns.Add("FailedUserCount", GetType(String))
        _intuneObjTable.Columns.Add("InstalledUserCount", GetType(String))
        _intuneObjTable.Columns.Add("PendingInstallUserCount", GetType(String))
        _intuneObjTable.Columns.Add("NotApplicableUserCount", GetType(String))
        _intuneObjTable.Columns.Add("NotInstalledUserCount", GetType(String))
        _intuneObjTable.Columns.Add("Classification", GetType(String))
        _intuneObjTable.Columns.Add("AppPublisher", GetType(String))
        _intuneObjTable.Columns.Add("AppCreatedDate", GetType(DateTime))
        _intuneObjTable.Columns.Add("AppModifiedDate", GetType(DateTime))
        _intuneObjTable.Columns.Add("AppAssigned", GetType(Boolean))
        _intuneObjTable.Columns.Add("IsUpdate", GetType(Boolean))
        _intuneObjTable.Columns.Add("IsCustom", GetType(Boolean))
        _intuneObjTable.Columns.Add("AppNotes", GetType(String))

    End Sub

#End Region

#Region "Data Pulling and Connection"

    ''' <summary>
    ''' Rebuilt on every right-click of a single row. Each item's Tag is the key
    ''' CtxMnuApps_ItemClicked switches on, and the menu's own Tag is set to the Integer row index
    ''' so that handler takes the single-row branch. A non-GUID AppId makes New Guid throw before
    ''' any item is added, so the error is logged and the menu stays empty.
    ''' </summary>
    Private Sub BuildAppContextMenu(rowIndex As Integer)

        Try

            If CtxMnuApps.Items.Count > 0 Then
                CtxMnuApps.Items.Clear()
            End If

            Dim appId = CType(DgvApplications.Rows(rowIndex).DataBoundItem, DataRowView).Row.Item("AppId").ToString
            Dim packageEncryptionInfo = encryptionInfos.GetItem(New Guid(appId))

            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "View in Intune (opens browser)", .Tag = "View"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripSeparator()
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Manage assignments", .Tag = "ManAssign"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Manage ESP associations", .Tag = "ManESPAssign"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripSeparator()
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Delete assignments", .Tag = "DelAssign"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Delete application", .Tag = "DelApp"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripSeparator()
            )
            ' Enabled only when a key record exists for this app's GUID; the tooltip explains why
            ' the item is disabled.
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Extract Content", .Tag = "ExtractPackage", .Enabled = (Not packageEncryptionInfo Is Nothing), .ToolTipText = If(packageEncryptionInfo Is Nothing, "No encryption info found. See the documentation for more info.", Nothing)}
            )

            If rowIndex >= 0 Then
                CtxMnuApps.Tag = rowIndex
            End If

        Catch ex As Exception

            Logger.Write($"An error occurred while building the context menu: {ex.Message}", Logger.Severity.Errors)

        End Try

    End Sub
    ''' <summary>
    ''' Bulk variant. The menu's Tag receives the whole selected-row collection, which is
    ''' IEnumerable, and that is how CtxMnuApps_ItemClicked chooses its bulk branch.
    ''' </summary>
    Private Sub BuildAppContextMenu(rows As DataGridViewSelectedRowCollection)

        Try

            If CtxMnuApps.Items.Count > 0 Then
                CtxMnuApps.Items.Clear()
            End If

            Dim appIds = New List(Of String)

            For Each row As DataGridViewRow In rows
                appIds.Add(CType(row.DataBoundItem, DataRowView).Row.Item("AppId").ToString)
            Next

            ' Extraction is offered when at least one selected app has stored info;
            ' ExtractPackages then skips the apps without it. For example, three selected rows
            ' with one record among them give an enabled item.
            Dim hasAnyEncryptionInfo As Boolean = appIds.Any(Function(ei) Not encryptionInfos.GetItem(New Guid(ei)) Is Nothing)

            ' The DO priority subitems carry no Tag and run through their own Click handlers. The
            ' ItemClicked dispatch matches no case for them or for their parent item.
            Dim ctxMnuSetDoPriority As New ToolStripMenuItem With {.Text = "Manage DO priority"}
            Dim ctxMnuSetDoBackground As New ToolStripMenuItem("Background", Nothing, AddressOf CtxMnuSetDoBackground_Clicked)
            ctxMnuSetDoPriority.DropDownItems.Add(ctxMnuSetDoBackground)

            Dim ctxMnuSetDoForeground As New ToolStripMenuItem("Foreground", Nothing, AddressOf CtxMnuSetDoForeground_Clicked)
            ctxMnuSetDoPriority.DropDownItems.Add(ctxMnuSetDoForeground)

            CtxMnuApps.Items.Add(ctxMnuSetDoPriority)

            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Manage assignments", .Tag = "ManAssignBulk"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Manage ESP associations", .Tag = "ManESPAssignBulk"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripSeparator()
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Delete assignments", .Tag = "DelAssignBulk"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Delete applications", .Tag = "DelAppBulk"}
            )
            CtxMnuApps.Items.Add(
                New ToolStripSeparator()
            )
            CtxMnuApps.Items.Add(
                New ToolStripMenuItem With {.Text = "Extract Content(s)", .Tag = "ExtractPackageBulk", .Enabled = hasAnyEncryptionInfo, .ToolTipText = If(hasAnyEncryptionInfo, Nothing, "No encryption info found on selected items. See the documentation for more info.")}
            )

            If rows.Count >= 0 Then
                CtxMnuApps.Tag = rows
            End If

        Catch ex As Exception

            Logger.Write($"An error occurred while building the context menu: {ex.Message}", Logger.Severity.Errors)

        End Try

    End Sub

    ''' <summary>
    ''' Passes only the selected rows whose AppAssigned flag is True, with foreground as the target
    ''' priority; the view applies the change itself. Afterwards the number of items still ticked in
    ''' its view model is reported: 3 gives "3 assignments updated" and 1 gives "1 assignment
    ''' updated".
    ''' </summary>
    Private Sub CtxMnuSetDoForeground_Clicked(sender As Object, e As EventArgs)

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        Dim selectedAppIds As New List(Of String)
        For Each row As DataGridViewRow In DgvApplications.SelectedRows

            If CBool(CType(row.DataBoundItem, DataRowView).Row.Item("AppAssigned")) Then
                selectedAppIds.Add(CType(row.DataBoundItem, DataRowView).Row.Item("AppId").ToString())
            End If

        Next

        ' The title counts only the assigned apps collected above, not every selected row.
        Dim multiSelectAssignmentListView = _subFormFactory.CreateIntuneManageDeliveryOptimizationPriorityView(
            DisplayedTenant.Id,
            $"{selectedAppIds.Count} Win32 apps",
            selectedAppIds,
            mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority.foreground
            )
        Dim multiSelectAppsDoPriority = CType(multiSelectAssignmentListView.DataContext, IntuneManageDeliveryOptimizationPriorityViewModel)

        If multiSelectAssignmentListView.ShowDialog Then
            Dim selectedApps = multiSelectAppsDoPriority.Items.Where(Function(doPriority As ISelectable) doPriority.IsSelected)
            MessageBox.Show($"{selectedApps.Count} assignment{If(selectedApps.Count > 1, "s", "")} updated", "DO Priority To Foreground")
        End If

        ChangeUIState(True)

        Me.Cursor = Cursors.Default

    End Sub

    ''' <summary>
    ''' Same flow as the foreground handler, but the target passed is notConfigured, which is what
    ''' Background sets here.
    ''' </summary>
    Private Sub CtxMnuSetDoBackground_Clicked(sender As Object, e As EventArgs)

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        Dim selectedAppIds As New List(Of String)
        For Each row As DataGridViewRow In DgvApplications.SelectedRows

            If CBool(CType(row.DataBoundItem, DataRowView).Row.Item("AppAssigned")) Then
                selectedAppIds.Add(CType(row.DataBoundItem, DataRowView).Row.Item("AppId").ToString())
            End If

        Next

        Dim multiSelectAssignmentListView = _subFormFactory.CreateIntuneManageDeliveryOptimizationPriorityView(
            DisplayedTenant.Id,
            $"{selectedAppIds.Count} Win32 apps",
            selectedAppIds,
            mobileAppAssignmentSettings.win32LobAppDeliveryOptimizationPriority.notConfigured
            )
        Dim multiSelectAppsDoPriority = CType(multiSelectAssignmentListView.DataContext, IntuneManageDeliveryOptimizationPriorityViewModel)

        If multiSelectAssignmentListView.ShowDialog Then
            Dim selectedApps = multiSelectAppsDoPriority.Items.Where(Function(doPriority As ISelectable) doPriority.IsSelected)
            MessageBox.Show($"{selectedApps.Count} assignment{If(selectedApps.Count > 1, "s", "")} updated", "DO Priority To Background")
        End If

        ChangeUIState(True)

        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Column chooser for header right-clicks. It lists every grid column except IsUpdate (name
    ''' compared ignoring case), with a check mark that mirrors the column's current visibility and
    ''' a Tag holding the column name for ProcessContextMenuRequest.
    ''' </summary>
    Private Sub BuildContextMenu()

        Try

            CtxMnuApplications.Items.Clear()

            CtxMnuApplications.Items.Add(
                    New ToolStripMenuItem With {.Text = "Default View", .Checked = False, .Tag = DEFAULT_VIEW}
                )

            CtxMnuApplications.Items.Add(
                    New ToolStripSeparator()
                )

            For Each column As DataGridViewColumn In DgvApplications.Columns
                If String.Compare(column.Name, "IsUpdate", True) <> 0 Then
                    CtxMnuApplications.Items.Add(
                        New ToolStripMenuItem With {.Text = column.HeaderText, .Checked = column.Visible, .Tag = column.Name}
                    )
                End If

            Next

        Catch ex As Exception

            Logger.Write($"An error occurred while building the context menu: {ex.Message}", Logger.Severity.Errors)

        End Try

    End Sub

    ''' <summary>
    ''' Handles the column chooser. Default View resets all columns; any other item toggles the
    ''' column named by its Tag.
    ''' </summary>
    Private Sub ProcessContextMenuRequest(clickedItem As ToolStripItem)

        Try

            CtxMnuApplications.Hide()

            ' Separators have no Tag, so a click on one throws here and is only logged.
            Dim itemTag As String = clickedItem.Tag.ToString

            If itemTag = DEFAULT_VIEW Then

                SetViewToDefault()

            Else

                ' Let's check the state of the menu item and check whether the state transition is possible.
                Dim columnCount As Integer = 0
                For Each column As DataGridViewColumn In DgvApplications.Columns
                    If column.Visible Then
                        columnCount += 1
                    End If
                Next

                ' Refuses to hide the last visible column. If only AppName is visible, clicking it
                ' counts 1 visible column while AppName is visible, so nothing changes; showing a
                ' hidden column is always allowed.
                If columnCount > 1 OrElse Not DgvApplications.Columns(itemTag).Visible Then
                    DgvApplications.Columns(itemTag).Visible = Not DgvApplications.Columns(itemTag).Visible
                End If

            End If

        Catch ex As Exception
            Logger.Write($"An error occurred while processing an item of the context menu: {ex.Message}", Logger.Severity.Errors)
        End Try

    End Sub

    ''' <summary>
    ''' Assumes Responses is in the same order as appIds, so response i belongs to appIds(i). A 2xx
    ''' status removes the stored key. Any other status keeps it, and a removal failure for one
    ''' app is logged without stopping the rest.
    ''' </summary>
    Private Sub CleanIntuneAppEncryptionInfoDB(appIds As List(Of String), deletionResult As BatchResultCollection)
        Try
            For appIdIndex = 0 To deletionResult.Responses.Count - 1
                If deletionResult.Responses(appIdIndex).status >= 200 AndAlso deletionResult.Responses(appIdIndex).status < 300 Then
                    Try
                        encryptionInfos.RemoveItem(Guid.Parse(appIds(appIdIndex)))
                    Catch ex As Exception
                        Logger.Write($"Unable to remove encryption info from the list. {ex.Message}")
                    End Try
                End If
            Next
        Catch e As Exception
            Logger.WriteException("while removing Intune app encryption info from the DB", e)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every assignment of each app with one call per assignment, and the progress window
    ''' tracks both app and assignment counts. Each app has its own Try, so a failure shows its
    ''' message, leaves that row's flag unchanged and moves on to the next app.
    ''' </summary>
    Private Sub DeleteAssignments(apps As List(Of DataRow))

        Dim progressForm As New FrmIntuneProgress(False)
        progressForm.Show(Me)
        progressForm.AppCount = apps.Count

        For Each selectedItem As DataRow In apps

            Try

                progressForm.ProgressApplication(selectedItem("AppName").ToString)

                Dim appId = selectedItem("AppId").ToString
                ' The assignments are read fresh from the server, so ones created elsewhere since
                ' the last query are deleted too.
                Dim currentAssignments = IntuneSrv.GetAssignmentCollection(appId).Items

                progressForm.ResetAssignment()
                progressForm.AssignmentCount = currentAssignments.Count

                For Each assignment In currentAssignments

                    progressForm.ProgressAssignment()

                    ' Delete the assignment
                    IntuneSrv.DeleteAssignment(appId, assignment.id)

                Next

                ' Updates the bound row so that the grid shows the app as unassigned without a
                ' reload.
                selectedItem("AppAssigned") = False

            Catch ex As Exception

                Logger.Write($"An error occurred while deleting assignments: {ex.Message}", Logger.Severity.Errors)
                MessageBox.Show(ex.Message)

            End Try

        Next

        progressForm.Close()

        ' The cached report no longer matches the server, so later loads bypass the cache.
        _forceReload = True

    End Sub

    ''' <summary>
    ''' The dialog is prefilled with the stored key and IV, or with Nothing for both when no record
    ''' exists, and the values left in the dialog are the ones used. Content goes to a subfolder
    ''' named after the sanitized app name inside the chosen output folder, and Explorer then opens
    ''' it.
    ''' </summary>
    Private Sub ExtractPackage(selectedItem As DataRow)

        Try
            ChangeUIState(False)
            Dim appName = selectedItem("AppName").ToString
            ' Sanitized so that characters not allowed in folder names do not break the path built
            ' below.
            Dim appNameFSOK = CylaTra.FileSystem.SanitizeFolderName(appName)
            Dim appId = selectedItem("AppId").ToString
            Dim encryptionInfo = encryptionInfos.GetItem(New Guid(appId))

            Dim ExtractionDialog As New FrmIntuneExtractInfo(appId, encryptionInfo?.EncryptionKey, encryptionInfo?.InitializationVector)

            If ExtractionDialog.ShowDialog = DialogResult.OK Then

                'Slug the appName
                Dim finalFolder = IO.Path.Combine(ExtractionDialog.OutputFolder, appNameFSOK)

                Me.Cursor = Cursors.WaitCursor
                DisplayWaitingMessage("Extracting…")
                IntuneSrv.ExtractAppContent(appId, ExtractionDialog.EncryptionKey, ExtractionDialog.InitializationVector, finalFolder)

                Process.Start("explorer.exe", finalFolder)

            End If
        Catch ex As Exception
            Dim errMsg = $"An error occurred while extracting an Intune package: {ex.Message}"
            Logger.Write(errMsg, Logger.Severity.Errors)
            MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Runs on both success and failure, because the catch does not return.
        DisplayWaitingMessage()
        Me.Cursor = Cursors.Default
        ChangeUIState(True)

    End Sub

    ''' <summary>
    ''' Here the dialog only supplies the output folder: its placeholder key fields are ignored, and
    ''' each app uses its own stored key and IV. Apps without stored info are logged and skipped. A
    ''' single Try wraps the loop, so an exception ends all remaining extractions.
    ''' </summary>
    Private Sub ExtractPackages()

        Try
            ChangeUIState(False)
            Dim ExtractionDialog As New FrmIntuneExtractInfo("<multiple>", "<multiple>", "<multiple>")

            If ExtractionDialog.ShowDialog = DialogResult.OK Then
                Me.Cursor = Cursors.WaitCursor
                For Each row As DataGridViewRow In DgvApplications.SelectedRows
                    Dim appId = CType(row.DataBoundItem, DataRowView).Row.Item("AppId").ToString()
                    Dim appName = CType(row.DataBoundItem, DataRowView).Row.Item("AppName").ToString
                    Dim appNameFSOK = CylaTra.FileSystem.SanitizeFolderName(appName)

                    Dim finalFolder = IO.Path.Combine(ExtractionDialog.OutputFolder, appNameFSOK)

                    ' Two apps with the same sanitized name would otherwise share a folder, so
                    ' when the folder already exists the first eight characters of the app id are
                    ' appended. For example, Out\App with an id starting 1a2b3c4d becomes
                    ' Out\App_1a2b3c4d.
                    If IO.Directory.Exists(finalFolder) Then
                        finalFolder = $"{finalFolder}_{appId.Substring(0, 8)}"
                    End If

                    Dim encryptionInfo = encryptionInfos.GetItem(New Guid(appId))

                    If Not encryptionInfo Is Nothing Then
                        DisplayWaitingMessage($"Extracting: {appName}…")
                        IntuneSrv.ExtractAppContent(appId, encryptionInfo?.EncryptionKey, encryptionInfo?.InitializationVector, finalFolder)
                    Else
                        Logger.Write($"No encryption info found for {appName}.", Logger.Severity.Warning)
                    End If

                Next
                ' Opens the parent output folder, since each app gets its own subfolder beneath
                ' it.
                Process.Start("explorer.exe", ExtractionDialog.OutputFolder)
            End If
        Catch ex As Exception
            Dim errMsg = $"An error occurred while extracting an Intune package: {ex.Message}"
            Logger.Write(errMsg, Logger.Severity.Errors)
            MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        DisplayWaitingMessage()
        Me.Cursor = Cursors.Default
        ChangeUIState(True)
    End Sub

    ''' <summary>
    ''' Fetches the app's current assignments, lets the user edit them in FrmManageAssignments, and
    ''' passes both the old and new lists to UpdateAssignments. The assignments are then read back
    ''' to refresh AppAssigned on the row. A failure in that read-back is ignored, so the success
    ''' message still appears.
    ''' </summary>
    Private Sub ReplaceAssignments(selectedItem As DataRow)

        Try

            ' Disable the UI and display a message to the user
            Me.Cursor = Cursors.WaitCursor
            ChangeUIState(False)
            DisplayWaitingMessage("Retrieving current assignments…")

            Dim currentAssignments = IntuneSrv.GetAssignmentCollection(selectedItem("AppId").ToString).Items
            ' IsUpdate is converted through its string form; CBool accepts the "True" and "False"
            ' that a Boolean column produces.
            Dim assignmentDialog As New FrmManageAssignments(DisplayedTenant, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none, currentAssignments, WebProxy, selectedItem("AppName").ToString, False, CBool(selectedItem("IsUpdate").ToString), True, ShowAzureFilterState)

            ' Clear the waiting message
            DisplayWaitingMessage()

            If assignmentDialog.ShowDialog(Me) = DialogResult.OK Then

                DisplayWaitingMessage("Updating assignments…")

                IntuneSrv.UpdateAssignments(selectedItem("AppId").ToString, currentAssignments, assignmentDialog.Assignments.Items)

                Try
                    currentAssignments = IntuneSrv.GetAssignmentCollection(selectedItem("AppId").ToString).Items
                    UpdateAssignmentStatus(selectedItem, currentAssignments)
                Catch

                End Try

                MessageBox.Show("The new assignments have been applied.", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)

            End If

        Catch ex As Exception

            Logger.Write($"An error occurred while replacing assignments: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while replacing assignments: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Me.Cursor = Cursors.Default
        DisplayWaitingMessage()
        ChangeUIState(True)

    End Sub

    ''' <summary>
    ''' Sets the flag from whether any assignment remains. Any exception is swallowed and the flag
    ''' keeps its old value.
    ''' </summary>
    Private Sub UpdateAssignmentStatus(selectedItem As DataRow, assignments As List(Of MobileAppAssignment))

        Try
            selectedItem("AppAssigned") = assignments.Count <> 0
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Takes only rows that are still visible and reads their ids from the grid cells. The delete
    ''' runs as an Async Sub, so control returns here at its first Await and the cursor is reset
    ''' while the batch is still running. DeleteApplicationsBatchJob re-enables the UI itself when
    ''' it finishes.
    ''' </summary>
    Private Sub DeleteSelectedApps()

        Dim apps As New List(Of String)

        For Each row As DataGridViewRow In DgvApplications.SelectedRows
            'Verify that we process only the visible apps.
            If row.Visible = True Then
                apps.Add(row.Cells("AppId").Value.ToString())
            End If
        Next

        If apps.Any Then

            If MessageBox.Show($"Are you sure you want to delete {apps.Count} application{If(apps.Count > 1, "s", "")}?", "Delete Applications", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Me.Cursor = Cursors.WaitCursor
                DeleteApplicationsBatchJob(apps)
                Me.Cursor = Cursors.Default
            End If

        End If

    End Sub

    ''' <summary>
    ''' Unlike DeleteSelectedApps, this takes every selected row without a visibility check and
    ''' passes whole DataRows, so DeleteAssignments can update their flags.
    ''' </summary>
    Private Sub DeleteSelectedAppAssignments()

        Dim apps As New List(Of DataRow)

        For Each row As DataGridViewRow In DgvApplications.SelectedRows
            apps.Add(CType(row.DataBoundItem, DataRowView).Row)
        Next

        If apps.Any Then

            If MessageBox.Show($"Are you sure you want to delete all assignments for {apps.Count} application{If(apps.Count > 1, "s", "")}?", "Delete Assignments", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                Me.Cursor = Cursors.WaitCursor
                ChangeUIState(False)
                DisplayWaitingMessage("Deleting assignments…")
                DeleteAssignments(apps)
                Me.Cursor = Cursors.Default
                ChangeUIState(True)
                DisplayWaitingMessage()
            End If

        End If

    End Sub

    ''' <summary>
    ''' The first dialog starts with nothing chosen and picks the ESPs. The second applies them to
    ''' every selected app through the view model. The success message appears whenever that second
    ''' dialog returns True.
    ''' </summary>
    ''' <summary>
    ''' The bulk form of ReplaceAssignments: the assignments picked once, starting from none, replace those of every
    ''' selected app. An app that fails is reported at the end and the others go on.
    ''' </summary>
    Private Sub UpdateSelectedAppAssignments()

        ' The rows are captured before the dialog opens, so a selection change made while it is
        ' open does not change which apps are updated.
        Dim apps = DgvApplications.SelectedRows.Cast(Of DataGridViewRow)().Select(Function(row) CType(row.DataBoundItem, DataRowView).Row).ToList()
        If Not apps.Any Then Return

        ' The dialog starts from an empty list. The update flag is True only when every selected
        ' app is an update, so one non-update app makes it False.
        Dim assignmentDialog As New FrmManageAssignments(DisplayedTenant, mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.none, New List(Of MobileAppAssignment), WebProxy, $"{apps.Count} Win32 apps", False, apps.All(Function(app) CBool(app("IsUpdate").ToString)), True, ShowAzureFilterState)
        If assignmentDialog.ShowDialog(Me) <> DialogResult.OK Then Return

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        DisplayWaitingMessage("Updating assignments…")
        Dim failures As New List(Of String)
        For Each app In apps
            Try
                Dim appId = app("AppId").ToString
                ' Each app's current assignments are fetched right before its replace, so the old
                ' set swapped out is that app's own.
                IntuneSrv.UpdateAssignments(appId, IntuneSrv.GetAssignmentCollection(appId).Items, assignmentDialog.Assignments.Items)
                ' A second read confirms what the server now holds and sets AppAssigned from it.
                UpdateAssignmentStatus(app, IntuneSrv.GetAssignmentCollection(appId).Items)
            Catch ex As Exception
                Logger.Write($"An error occurred while replacing the assignments of {app("AppName")}: {ex.Message}", Logger.Severity.Errors)
                failures.Add($"{app("AppName")}: {ex.Message}")
            End Try
        Next
        Me.Cursor = Cursors.Default
        DisplayWaitingMessage()
        ChangeUIState(True)

        If failures.Any Then
            MessageBox.Show($"The assignments of these applications could not be replaced:{Environment.NewLine}{String.Join(Environment.NewLine, failures)}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            MessageBox.Show("The new assignments have been applied.", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

    End Sub

    ''' <summary>
    ''' The titles use the count of selected rows, and the app ids come from every selected row. The
    ''' bulk view receives both id lists and performs the change, so the grid is not refreshed here.
    ''' </summary>
    Private Sub UpdateSelectedAppEspAssociations()

        Dim multiSelectEspsList = _subFormFactory.CreateDeviceEnrollmentConfigurationView(DisplayedTenant, $"{DgvApplications.SelectedRows.Count} Win32 apps", New List(Of String), True)

        If multiSelectEspsList.ShowDialog Then
            Dim selectedEspsIds = CType(multiSelectEspsList.DataContext, CalteVan.ViewModel.DeviceEnrollmentConfigurationViewModel).Items.Where(Function(esp) esp.IsSelected).Select(Function(esp) esp.Id).ToList()
            Dim selectedApps As New List(Of String)

            For Each row As DataGridViewRow In DgvApplications.SelectedRows
                selectedApps.Add(CType(row.DataBoundItem, DataRowView).Row.Item("AppId").ToString())
            Next

            Dim multiSelectAssignmentListView = _subFormFactory.CreateIntuneManageEspBulkViewModel(DisplayedTenant.Id,
                                                                                        $"{DgvApplications.SelectedRows.Count} Win32 apps",
                                                                                        selectedApps,
                                                                                        selectedEspsIds)

            If multiSelectAssignmentListView.ShowDialog Then
                MessageBox.Show("ESP associations successfully updated.", "ESP Bulk Edit", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If

        End If

    End Sub

#End Region

#Region "Objects Processing and Display"

    ''' <summary>
    ''' Last filter expression handed to BindingSource1.
    ''' </summary>
    Private Property Filter As String = String.Empty
    ''' <summary>
    ''' Joins an object-type clause that ends in AND with a scope clause into one DataView filter.
    ''' For example, object type 2 with scope 0 gives "IsUpdate = False AND IsCustom = False AND
    ''' (AppNotes LIKE '%PmpUpdateId:%' OR …)". Object type 0 adds no clause, and scope 1 matches
    ''' every row, including null notes. Errors raised when the BindingSource parses the expression
    ''' are shown in the message box.
    ''' </summary>
    Private Sub ApplyFilter()

        Try

            Dim userFilter As String = String.Empty
            Dim objectFilter As String = String.Empty

            ' Scope Selection
            Select Case CmbBxSelectScope.SelectedIndex
                Case 0
                    ' Scope 0 keeps only the apps whose notes contain one of the four Pmp id
                    ' markers.
                    userFilter = "(AppNotes LIKE '%PmpUpdateId:%' OR AppNotes LIKE '%PmpCustomUpdateId:%' OR AppNotes LIKE '%PmpAppId:%' OR AppNotes LIKE '%PmpCustomAppId:%')"
                Case 1
                    userFilter = "(AppNotes IS NULL OR AppNotes LIKE '%')"
            End Select

            ' Object Types Selection
            Select Case CmbBxSelectObjectType.SelectedIndex
                Case 1
                    objectFilter = "IsUpdate = False AND "
                Case 2
                    objectFilter = "IsUpdate = False AND IsCustom = False AND "
                Case 3
                    objectFilter = "IsUpdate = False AND IsCustom = True AND "
                Case 4
                    objectFilter = "IsUpdate = True AND "
                Case 5
                    objectFilter = "IsUpdate = True AND IsCustom = False AND "
                Case 6
                    objectFilter = "IsUpdate = True AND IsCustom = True AND "
            End Select

            Filter = $"{objectFilter}{userFilter}"

            BindingSource1.Filter = Filter

        Catch ex As Exception
            MessageBox.Show($"{ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    ''' <summary>
    ''' The three selection-dependent buttons need both isEnabled and at least one selected row, so
    ''' re-enabling with nothing selected leaves them off. The grid itself is not touched; callers
    ''' that must block it disable it separately.
    ''' </summary>
    Private Sub ChangeUIState(isEnabled As Boolean)

        BtnSelectAll.Enabled = isEnabled
        BtnSelectNone.Enabled = isEnabled
        BtnQuery.Enabled = isEnabled
        BtnExport.Enabled = isEnabled
        BtnShowCategories.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count > 0
        BtnDeleteApps.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count > 0
        BtnDeleteAssignments.Enabled = isEnabled AndAlso DgvApplications.SelectedRows.Count > 0

        CmbBxSelectObjectType.Enabled = isEnabled
        CmbBxSelectScope.Enabled = isEnabled

    End Sub

    ''' <summary>
    ''' Centers the label over the grid using X = grid.X + (grid.Width − label.Width) / 2; for
    ''' example, a grid at 10 that is 600 wide with a 200-wide label gives 210. Refresh paints the
    ''' label at once, since several callers then make blocking calls on the UI thread. A null or
    ''' empty message hides the label instead.
    ''' </summary>
    Private Sub DisplayWaitingMessage(message As String)

        If Not String.IsNullOrEmpty(message) Then

            Try
                LblWaiting.Text = message
                LblWaiting.Location = New System.Drawing.Point(CInt(DgvApplications.Location.X + (DgvApplications.Width - LblWaiting.Size.Width) / 2),
                                                                CInt(DgvApplications.Location.Y + (DgvApplications.Size.Height - LblWaiting.Height) / 2))
                LblWaiting.Visible = True
                LblWaiting.Refresh()
            Catch
            End Try

        Else
            DisplayWaitingMessage()
        End If

    End Sub

    Private Sub DisplayWaitingMessage()

        LblWaiting.Visible = False
        LblWaiting.Refresh()

    End Sub

    ''' <summary>
    ''' Clears the table, then adds one row per app unless the form is closing, in which case the
    ''' table stays empty and the controls stay disabled. A failing app is reported and skipped
    ''' without stopping the rest. The closing ChangeUIState(True) is how Connect and BtnQuery_Click
    ''' get their controls back.
    ''' </summary>
    Private Sub DisplayApplications(applicationList As List(Of Win32LoBApp), installationStatusList As List(Of AppInstallationStatusItem))

        ' Clear all rows before adding new ones
        _intuneObjTable.Clear()

        If Not _formClosed Then

            For Each app In applicationList

                Try
                    ' Add new rows
                    Dim isUpdate As Boolean = Not String.IsNullOrEmpty(app.notes) AndAlso
                                                  (app.notes.ToLower().Contains("pmpupdateid:") OrElse app.notes.ToLower().Contains("pmpcustomupdateid:"))

                    ' The markers are matched on lower-cased notes, so any casing counts. Notes
                    ' containing PmpCustomUpdateId: make the row both update and custom,
                    ' classified as Updates; PmpAppId: alone makes it neither.
                    Dim isCustom As Boolean = Not String.IsNullOrEmpty(app.notes) AndAlso
                                                  (app.notes.ToLower().Contains("pmpcustomappid:") OrElse app.notes.ToLower().Contains("pmpcustomupdateid:"))


                    Dim row = Me._intuneObjTable.NewRow()
                    row("AppId") = app.id
                    row("AppName") = app.displayName
                    row("AppDescription") = app.description
                    row("AppPublisher") = app.publisher
                    row("AppCreatedDate") = app.createdDateTime
                    row("AppModifiedDate") = app.lastModifiedDateTime
                    row("AppAssigned") = app.isAssigned
                    row("IsUpdate") = isUpdate
                    row("IsCustom") = isCustom
                    row("AppNotes") = app.notes
                    row("Classification") = If(isUpdate, "Updates", "Applications")

                    ' The first status item with the same id is used; if there is none, all ten
                    ' counts read "n/a".
                    Dim appInstallationStatus = installationStatusList.FirstOrDefault(Function(a) a.ApplicationId = app.id)

                    If Not appInstallationStatus Is Nothing Then
                        row("InstalledDeviceCount") = appInstallationStatus.InstalledDeviceCount.ToString
                        row("InstalledUserCount") = appInstallationStatus.InstalledUserCount.ToString
                        row("PendingInstallDeviceCount") = appInstallationStatus.PendingInstallDeviceCount.ToString
                        row("NotApplicableDeviceCount") = appInstallationStatus.NotApplicableDeviceCount.ToString
                        row("FailedDeviceCount") = appInstallationStatus.FailedDeviceCount.ToString
                        row("NotInstalledDeviceCount") = appInstallationStatus.NotInstalledDeviceCount.ToString
                        row("FailedUserCount") = appInstallationStatus.FailedUserCount.ToString
                        row("PendingInstallUserCount") = appInstallationStatus.PendingInstallUserCount.ToString
                        row("NotApplicableUserCount") = appInstallationStatus.NotApplicableUserCount.ToString
                        row("NotInstalledUserCount") = appInstallationStatus.NotInstalledUserCount.ToString
                    Else
                        row("InstalledDeviceCount") = "n/a"
                        row("InstalledUserCount") = "n/a"
                        row("PendingInstallDeviceCount") = "n/a"
                        row("NotApplicableDeviceCount") = "n/a"
                        row("FailedDeviceCount") = "n/a"
                        row("NotInstalledDeviceCount") = "n/a"
                        row("FailedUserCount") = "n/a"
                        row("PendingInstallUserCount") = "n/a"
                        row("NotApplicableUserCount") = "n/a"
                        row("NotInstalledUserCount") = "n/a"
                    End If

                    Me._intuneObjTable.Rows.Add(row)

                Catch ex As Exception
                    Logger.Write($"An error occurred while displaying an application: {ex.Message}", Logger.Severity.Errors)
                    System.Windows.Forms.MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
                End Try

            Next

            ChangeUIState(True)

        End If

    End Sub

    Private Property IntuneSrv As IntuneServer
    ''' <summary>
    ''' Page size for the app list query; the constructor overwrites this default.
    ''' </summary>
    Private Property GraphItemsPerPage As Integer = 20

    Private Property WebProxy As IWebProxy

    ''' <summary>
    ''' ReadOnly auto property, so the constructor assigns its backing field _DisplayedTenant
    ''' directly.
    ''' </summary>
    Private ReadOnly Property DisplayedTenant As Tenant

    Private Property ShowAzureFilterState As Boolean = False

    ''' <summary>
    ''' Runs once, from Shown. It first checks the roles returned by the sign-in against the app
    ''' ReadWrite permission; a non-empty result from IntuneRoleValidator.Validate shows the
    ''' permissions error and closes the form. Otherwise it loads, shows and filters the report.
    ''' Each failure type gets its own message, and only the success path re-enables the controls,
    ''' through DisplayApplications.
    ''' </summary>
    Private Async Function Connect() As Threading.Tasks.Task

        Try

            Me.Cursor = Cursors.WaitCursor

            ChangeUIState(False)
            DisplayWaitingMessage("Connecting to the server…")

            ' Check that the user can get apps
            If IntuneRoleValidator.Validate(IntuneSrv.ConnectAndGetRoles(DisplayedTenant.AuthenticationSettings).Select(Function(role) role.Value), New List(Of String)({"DeviceManagementApps.ReadWrite.All"}), False).Any() Then
                MessageBox.Show(My.Resources.Err_GetIntuneAppsPermissions, "Error while querying for Apps", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://rallatix.com/ui-doc-intune-authentication")
                Me.Close()
                ' Exit Try jumps past the catches to the cleanup below, so the waiting label and
                ' cursor are still reset while the form closes.
                Exit Try
            End If
            ' Retrieve the list of applications
            Dim report = Await GetReportResult(UseCache)

            ' Display the apps
            DisplayApplications(report.Item1, report.Item2)

            ' Apply the view filter
            ApplyFilter()

        Catch ex As ArgumentException

            ' Special case for a badly formatted authority in the authentication settings; that
            ' error gets a message that points to help on the topic.
            If ex.ParamName = "authority" AndAlso ex.Message.Contains("should be in Uri format") Then

                Dim errMsg As String = $"An error occurred while connecting to Intune: {ex.Message}. Please see: https://rallatix.com/authority-should-be-in-uri-format"

                Logger.Write(errMsg, Logger.Severity.Errors)

                MessageBox.Show(errMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://rallatix.com/authority-should-be-in-uri-format")

            Else

                Logger.Write($"An error occurred while connecting to Intune: {ex.Message}.", Logger.Severity.Errors)
                MessageBox.Show($"An error occurred while connecting to Intune: {ex.Message}.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

            End If

        Catch msalEx As Microsoft.Identity.Client.MsalServiceException

            Dim azureAppRegErrMsg = $"while connecting to Azure with your Azure App Registration details. {msalEx.Message}. Please review https://rallatix.com/ui-doc-intune-authentication."

            ' An invalid client secret is told apart from other MSAL service errors only so that
            ' its message box links to more specific help.
            If msalEx.Message.Contains("Invalid client secret is provided") Then
                Logger.WriteException("while connecting to Azure with your Azure App Registration details.", msalEx, Logger.Severity.Errors, "https://rallatix.com/intune-authentication-using-azure-app-registration")
                MessageBox.Show(azureAppRegErrMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error, MessageBoxDefaultButton.Button1, 0, "https://rallatix.com/intune-authentication-using-azure-app-registration#topic3 ")
            Else
                Logger.WriteException("while connecting to Azure with your Azure App Registration details.", msalEx, Logger.Severity.Errors, "https://rallatix.com/intune-authentication-using-azure-app-registration")
                MessageBox.Show(azureAppRegErrMsg, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        Catch ex As Exception

            MessageBox.Show($"An error occurred while connecting to Intune: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Logger.Write($"An error occurred while connecting to Intune: {ex.Message}", Logger.Severity.Errors)

        End Try

        DisplayWaitingMessage()
        Me.Cursor = Cursors.Default

    End Function

    ''' <summary>
    ''' Deletes all ids in one batch request and shows a message only when some deletions failed. It
    ''' then drops the stored encryption info for ids the batch reports as deleted, writes the whole
    ''' encryption collection back and reloads the grid. The reload reads UseCache before
    ''' _forceReload is set at the end, so this reload can still come from the cache. Callers
    ''' continue at its first Await.
    ''' </summary>
    Private Async Sub DeleteApplicationsBatchJob(appIds As List(Of String))

        Try
            Dim t = Diagnostics.Stopwatch.StartNew

            ' Disable the UI and display a message to the user
            ChangeUIState(False)
            Logger.Write($"Performing batch deletion of {appIds.Count} application{If(appIds.Count > 1, "s", "")}.")
            DisplayWaitingMessage("Deleting applications…")

            ' Perform the batch deletion and catch any exception that may happen.
            Dim result = Await IntuneSrv.DeleteApplicationAsBatchAsync(appIds)

            ' Stop the timer
            t.Stop()
            ' The plural test is count > 1, so a count of 0 reads as the singular "application".
            Logger.Write($"{result.SuccessCount} application{If(result.SuccessCount > 1, "s", "")} deleted: {t.Elapsed}")

            If result.FailedCount > 0 Then
                Logger.Write($"{result.FailedCount} application{If(result.FailedCount > 1, "s", "")} failed to be deleted.")
                System.Windows.Forms.MessageBox.Show($"{result.SuccessCount} application{If(result.SuccessCount > 1, "s", "")} deleted{vbCrLf}{result.FailedCount} application{If(result.FailedCount > 1, "s", "")} failed to be deleted.")
            End If

            'Clean Intune App encryption info. DB.
            CleanIntuneAppEncryptionInfoDB(appIds, result)
            ' Saved even when nothing was removed; a save error is only logged and the reload
            ' still runs.
            Try
                Me.encryptionInfoRepo.Save(_tenantEncryptionInfoCollection)
            Catch eUpdateEncryptionInfos As Exception
                Logger.WriteException("saving Intune app encryption info back to the DB", eUpdateEncryptionInfos)
            End Try

            ' Refresh the list of applications
            Dim report = Await GetReportResult(UseCache)

            ' Display the apps
            DisplayApplications(report.Item1, report.Item2)

            ' Apply the view filter
            ApplyFilter()

        Catch ex As Exception
            Logger.WriteException("while deleting an Intune application", ex)
            MessageBox.Show(ex.Message)
        End Try

        ' Clear internal cache
        _forceReload = True

        ' Clear waiting message and enable controls
        ChangeUIState(True)
        DisplayWaitingMessage()

    End Sub

    ''' <summary>
    ''' Asks Graph only for objects of type win32LobApp, with just the fields the table needs, paged
    ''' by GraphItemsPerPage. Errors are logged and an empty list is returned, which empties the
    ''' grid instead of failing the caller.
    ''' </summary>
    Private Async Function GetApplicationList() As Task(Of List(Of Win32LoBApp))

        Dim _applicationList As New List(Of Win32LoBApp)

        Try

            Dim filterBuilder = New RequestFilterBuilder
            Dim filter = filterBuilder.AddFilter(New RequestFilter.IsOf("microsoft.graph.win32LobApp")) _
                           .AddFilter(New RequestFilter.Select("id,displayName,description,publisher,createdDateTime,lastModifiedDateTime,notes,isAssigned")) _
                           .Build()

            ' Get all apps
            _applicationList = Await IntuneSrv.GetApplicationListAsync(filter, GraphItemsPerPage)

        Catch ex As Exception
            Logger.Write($"An error occurred while getting application list: {ex.Message}", Logger.Severity.Errors)
        End Try

        Return _applicationList

    End Function

    ''' <summary>
    ''' Same pattern as the app list: a failure gives an empty list, so every app then shows n/a
    ''' counts.
    ''' </summary>
    Private Async Function GetInstallationStatusList(useCache As Boolean) As Task(Of List(Of AppInstallationStatusItem))

        Dim _installationStatusList As New List(Of AppInstallationStatusItem)

        Try

            ' Get all the status info
            _installationStatusList = Await _reportProvider.GetAppInstallStatus(useCache)

        Catch ex As Exception
            Logger.WriteException("while getting app installation status", ex)
        End Try

        Return _installationStatusList

    End Function

    ''' <summary>
    ''' Starts both requests before awaiting either, so they run at the same time. Both helpers
    ''' catch their own exceptions, and after WhenAll both tasks have completed, so reading Result
    ''' neither blocks nor throws.
    ''' </summary>
    Private Async Function GetReportResult(useCache As Boolean) As Task(Of Tuple(Of List(Of Win32LoBApp), List(Of AppInstallationStatusItem)))

        Dim applicationListTask = GetApplicationList()
        Dim installationStatusListTask = GetInstallationStatusList(useCache)

        Await Task.WhenAll(applicationListTask, installationStatusListTask)

        Return New Tuple(Of List(Of Win32LoBApp), List(Of AppInstallationStatusItem))(applicationListTask.Result, installationStatusListTask.Result)

    End Function

    ''' <summary>
    ''' Reconciles which ESP profiles list this app. GetCurrentAppEsp gives the ids of the profiles
    ''' that include it now, and the dialog opens with those ticked. Each newly ticked profile gets
    ''' the app added and each unticked profile from the original set gets it removed; every change
    ''' sends that profile's full id list. For example, with current {A,B} and ticked {B,C}, C is
    ''' updated with the app added, B is left alone, and A is updated with it removed.
    ''' </summary>
    Private Async Sub ManageESPAssignments(selectedItem As DataRow)
        Try

            Me.Cursor = Cursors.WaitCursor
            ChangeUIState(False)
            DisplayWaitingMessage("Retrieving current ESP assignments")

            ' Refresh ESP profiles
            Await IntuneSrv.RefreshEspProfilesAsync
            Dim ESPs = Await IntuneSrv.GetEnrollmentStatusPageConfigurationsAsync
            Dim espAppId As String = selectedItem("AppId").ToString
            Dim appIds As New List(Of String)

            ' Get ESP assigned (ESP.selectedMobileAppIds)
            Dim currentApp = IntuneSrv.GetCurrentAppEsp(espAppId)

            Dim assignmentDialog = _subFormFactory.CreateDeviceEnrollmentConfigurationView(DisplayedTenant, selectedItem("AppName").ToString, currentApp, False)

            DisplayWaitingMessage()

            If assignmentDialog.ShowDialog Then

                Dim espVM = CType(assignmentDialog.DataContext, CalteVan.ViewModel.DeviceEnrollmentConfigurationViewModel)
                Dim selectedEspIds = espVM.Items.Where(Function(esp) esp.IsSelected).Select(Function(esp) esp.Id).ToList()
                appIds.Add(espAppId)
                For Each SelectedEsp In selectedEspIds

                    Dim Esp = ESPs.Where(Function(x) x.id = SelectedEsp).FirstOrDefault
                    ' Profiles that already include the app are skipped, so no update is sent for
                    ' them.
                    If Esp.selectedMobileAppIds.Contains(espAppId) Then Continue For
                    Esp.selectedMobileAppIds.Add(espAppId)
                    Await IntuneSrv.UpdateEspSelectedMobileAppIdsAsync(Esp.id, Esp.selectedMobileAppIds)

                Next

                ' Except returns the ids in the original set that are no longer ticked.
                Dim ESPstoRemove = currentApp.Except(selectedEspIds).ToList
                If ESPstoRemove.Count > 0 Then
                    For Each SelectedEsp In ESPstoRemove
                        Dim Esp = ESPs.Where(Function(x) x.id = SelectedEsp).FirstOrDefault
                        If Esp.selectedMobileAppIds.Contains(espAppId) Then
                            Esp.selectedMobileAppIds.Remove(espAppId)
                            Await IntuneSrv.UpdateEspSelectedMobileAppIdsAsync(Esp.id, Esp.selectedMobileAppIds)
                        End If
                    Next
                End If

            End If

        Catch ex As Exception

            Logger.Write($"An error occurred while managing ESP assignments: {ex.Message}", Logger.Severity.Errors)
            MessageBox.Show($"An error occurred while managing ESP assignments: {ex.Message}", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Me.Cursor = Cursors.Default
        ChangeUIState(True)
    End Sub

#End Region

#Region "Static Resources"

    ''' <summary>
    ''' Also runs from the Default View item. It sets the visibility of each of the 21 table
    ''' columns; AppId and IsUpdate stay hidden, and IsUpdate is also left out of the column
    ''' chooser, so the user cannot show it.
    ''' </summary>
    Private Sub SetViewToDefault()

        DgvApplications.Columns("AppId").Visible = False
        DgvApplications.Columns("AppName").Visible = True
        DgvApplications.Columns("AppDescription").Visible = True
        DgvApplications.Columns("InstalledDeviceCount").Visible = True
        DgvApplications.Columns("InstalledUserCount").Visible = True
        DgvApplications.Columns("FailedDeviceCount").Visible = False
        DgvApplications.Columns("PendingInstallDeviceCount").Visible = True
        DgvApplications.Columns("NotApplicableDeviceCount").Visible = True
        DgvApplications.Columns("NotInstalledDeviceCount").Visible = False
        DgvApplications.Columns("FailedUserCount").Visible = False
        DgvApplications.Columns("PendingInstallUserCount").Visible = False
        DgvApplications.Columns("NotApplicableUserCount").Visible = False
        DgvApplications.Columns("NotInstalledUserCount").Visible = False
        DgvApplications.Columns("Classification").Visible = True
        DgvApplications.Columns("AppPublisher").Visible = True
        DgvApplications.Columns("AppCreatedDate").Visible = False
        DgvApplications.Columns("AppModifiedDate").Visible = True
        DgvApplications.Columns("AppAssigned").Visible = True
        DgvApplications.Columns("IsUpdate").Visible = False
        DgvApplications.Columns("IsCustom").Visible = False
        DgvApplications.Columns("AppNotes").Visible = False

    End Sub

    ''' <summary>
    ''' Opens the category dialog for one app and passes it the form's IntuneServer.
    ''' </summary>
    Private Sub ShowCategories(appName As String, appId As String)

        Dim assignmentDialog As New FrmAppCategories(appName, appId, IntuneSrv)
        assignmentDialog.ShowDialog()

    End Sub

#End Region

#Region "Form Controls Events"

    Private Sub BtnDeleteApps_Click(sender As Object, e As EventArgs) Handles BtnDeleteApps.Click

        DeleteSelectedApps()

    End Sub

    Private Sub BtnDeleteAssignments_Click(sender As Object, e As EventArgs) Handles BtnDeleteAssignments.Click

        DeleteSelectedAppAssignments()

    End Sub

    ''' <summary>
    ''' Writes the grid to a CSV that uses the current culture's list separator, for example a
    ''' semicolon under cultures whose list separator is one. The header includes every column,
    ''' hidden ones too, and each row writes every cell.
    ''' </summary>
    Private Sub BtnExport_Click(sender As Object, e As EventArgs) Handles BtnExport.Click

        Try

            Dim ListSeparator As String = Globalization.CultureInfo.CurrentCulture.TextInfo.ListSeparator
            Dim NumberGroupSeparator As String = Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberGroupSeparator

            Dim appList As New SaveFileDialog
            Dim defaultFileNameDT As DateTime = DateTime.Now
            ' The name parts are not zero-padded, so single-digit months, hours or minutes appear
            ' as one digit.
            appList.FileName = $"Intune Apps Export {defaultFileNameDT.Year}-{defaultFileNameDT.Month}-{defaultFileNameDT.Day} {defaultFileNameDT.Hour}-{defaultFileNameDT.Minute}-{defaultFileNameDT.Second}"
            appList.Filter = "CSV Files|*.csv|All Files|*.*"

            If appList.ShowDialog = DialogResult.OK Then

                Using appFile = System.IO.File.CreateText(appList.FileName)

                    Dim columns As New List(Of String)
                    For Each column As DataGridViewColumn In DgvApplications.Columns
                        columns.Add(column.HeaderText)
                    Next

                    appFile.WriteLine(String.Join(ListSeparator, columns))

                    Dim appInfo As New List(Of String)
                    Dim cellValue As String = String.Empty

                    ' For each app
                    For Each row As DataGridViewRow In DgvApplications.Rows

                        appInfo.Clear()

                        ' For each cell
                        For Each cell As DataGridViewCell In row.Cells

                            ' Reinitialize the string value of the cell
                            cellValue = If(cell.Value Is Nothing, String.Empty, cell.Value.ToString)

                            Try
                                ' Date columns are written in the round-trip "o" format. A cell
                                ' that cannot be converted, such as an empty one, throws; the
                                ' error is logged and the raw text is kept.
                                If DgvApplications.Columns(cell.ColumnIndex).Name.EndsWith("Date") Then
                                    cellValue = $"{Convert.ToDateTime(cellValue):o}"
                                Else

                                    ' Remove digit group separators and any quote
                                    cellValue = cellValue.Replace(NumberGroupSeparator, String.Empty)
                                    ' Double quotes become single quotes so that the quotes put
                                    ' around each field below stay balanced. Removing group
                                    ' separators turns a count shown as 1,234 into 1234 under
                                    ' en-US.
                                    cellValue = cellValue.Replace(ChrW(34), ChrW(39))
                                End If

                            Catch ex As Exception
                                Logger.WriteException($"while formatting the content of a cell: {cell.Value}", ex)
                            End Try

                            ' Each field is quoted, so list separators inside text do not split
                            ' it.
                            appInfo.Add($"{ChrW(34)}{cellValue}{ChrW(34)}")
                        Next
                        appFile.WriteLine(String.Join(ListSeparator, appInfo))
                    Next
                End Using
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Acts only when exactly one row is selected, and blocks the grid during the edit.
    ''' </summary>
    Private Sub BtnManageAssignments_Click(sender As Object, e As EventArgs)

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        DgvApplications.Enabled = False

        Try

            ' Make sure one and only one row is selected
            If DgvApplications.SelectedRows.Count = 1 Then
                ReplaceAssignments(CType(DgvApplications.SelectedRows(0).DataBoundItem, DataRowView).Row)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Me.Cursor = Cursors.Default
        ChangeUIState(True)
        DgvApplications.Enabled = True

    End Sub

    ''' <summary>
    ''' The table is cleared first so stale rows disappear during the fetch. DisplayApplications
    ''' turns the controls back on, and holding Alt at click time skips the cache.
    ''' </summary>
    Private Async Sub BtnQuery_Click(sender As Object, e As EventArgs) Handles BtnQuery.Click

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        _intuneObjTable.Clear()

        ' Retrieve the list of applications
        Dim report = Await GetReportResult(UseCache)

        ' Display the apps
        DisplayApplications(report.Item1, report.Item2)

        ' Apply the view filter
        ApplyFilter()

        Me.Cursor = Cursors.Default

    End Sub

    Private Sub BtnSelectAll_Click(sender As Object, e As EventArgs) Handles BtnSelectAll.Click

        For Each row As DataGridViewRow In DgvApplications.Rows
            row.Selected = True
        Next

    End Sub

    Private Sub BtnSelectNone_Click(sender As Object, e As EventArgs) Handles BtnSelectNone.Click

        DgvApplications.ClearSelection()

    End Sub

    ''' <summary>
    ''' Uses the first selected row even when several are selected.
    ''' </summary>
    Private Sub BtnShowCategories_Click(sender As Object, e As EventArgs) Handles BtnShowCategories.Click

        Try
            If DgvApplications.SelectedRows.Count > 0 Then
                Dim selectedRow As DataGridViewRow = DgvApplications.SelectedRows(0)
                ShowCategories(selectedRow.Cells("AppName").Value.ToString(), selectedRow.Cells("AppId").Value.ToString())
            Else
                MessageBox.Show(My.Resources.Info_SelectOneApplication, "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub CmbBxSelectObjectType_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxSelectObjectType.SelectedIndexChanged

        Try
            ApplyFilter()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub

    Private Sub CmbBxSelectScope_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxSelectScope.SelectedIndexChanged

        Try
            ApplyFilter()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub CtxMnuApplications_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles CtxMnuApplications.ItemClicked
        ProcessContextMenuRequest(e.ClickedItem)
    End Sub

    ''' <summary>
    ''' The menu's Tag shows which builder ran: a row collection (IEnumerable) means bulk, an
    ''' Integer row index means single. The bulk actions re-read the grid's current selection
    ''' instead of the stored collection.
    ''' </summary>
    Private Sub CtxMnuApps_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles CtxMnuApps.ItemClicked

        Dim clickedItemTag = CStr(e.ClickedItem.Tag)
        Dim senderObj = CType(sender, ContextMenuStrip).Tag
        CtxMnuApps.Hide()

        If TypeOf (senderObj) Is IEnumerable Then

            Select Case clickedItemTag

                Case "ManAssignBulk"
                    UpdateSelectedAppAssignments()
                Case "ManESPAssignBulk"
                    UpdateSelectedAppEspAssociations()
                Case "DelAssignBulk"
                    DeleteSelectedAppAssignments()
                Case "DelAppBulk"
                    DeleteSelectedApps()
                Case "ExtractPackageBulk"
                    ExtractPackages()

            End Select

        Else

            ' The Tag holds the row index set by the single-row builder.
            Dim selectedRow = DgvApplications.Rows(CInt(senderObj))

            Select Case clickedItemTag

                Case "View"
                    ' The portal URL is built from the app id and opened in the default browser.
                    Dim intuneAppUrl As String = IntuneSrv.GetApplicationURLById(CStr(selectedRow.Cells("AppId").Value))
                    ObmeRen.FrmSettings.StartNewProcess(intuneAppUrl)

                Case "ManAssign"
                    ReplaceAssignments(CType(DgvApplications.Rows(CInt(senderObj)).DataBoundItem, DataRowView).Row)

                Case "ManESPAssign"
                    ManageESPAssignments(CType(DgvApplications.Rows(CInt(senderObj)).DataBoundItem, DataRowView).Row)
                Case "DelAssign"
                    Dim apps As New List(Of DataRow)
                    apps.Add(CType(selectedRow.DataBoundItem, DataRowView).Row)
                    DeleteAssignments(apps)

                Case "DelApp"
                    Dim appIds As New List(Of String)
                    appIds.Add(CStr(selectedRow.Cells("AppId").Value))
                    DeleteApplicationsBatchJob(appIds)

                Case "ExtractPackage"
                    ExtractPackage(CType(DgvApplications.Rows(CInt(senderObj)).DataBoundItem, DataRowView).Row)

            End Select

        End If

    End Sub

    ''' <summary>
    ''' A right-click on the header (row −1) opens the column chooser. A right-click on a row opens
    ''' the bulk menu when more than one row is selected; otherwise it selects the clicked row and
    ''' opens the single-row menu. Any exception is swallowed.
    ''' </summary>
    Private Sub DgvApplications_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvApplications.CellMouseClick
        Try
            If e.RowIndex = -1 AndAlso e.Button = MouseButtons.Right Then
                BuildContextMenu()
                CtxMnuApplications.Show(System.Windows.Forms.Cursor.Position)
            End If
            If e.RowIndex >= 0 AndAlso e.Button = MouseButtons.Right Then
                If DgvApplications.SelectedRows.Count > 1 Then
                    BuildAppContextMenu(DgvApplications.SelectedRows)
                    CtxMnuApps.Show(System.Windows.Forms.Cursor.Position)
                Else
                    ' Selected first, so actions that later read SelectedRows see this row.
                    DgvApplications.Rows(e.RowIndex).Selected = True
                    BuildAppContextMenu(e.RowIndex)
                    CtxMnuApps.Show(System.Windows.Forms.Cursor.Position)
                End If
            End If
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' A left double-click on a data row edits the assignments of the first selected row. The grid
    ''' is disabled meanwhile, so a second click cannot start another edit.
    ''' </summary>
    Private Sub DgvApplications_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvApplications.CellMouseDoubleClick

        Me.Cursor = Cursors.WaitCursor
        ChangeUIState(False)
        DgvApplications.Enabled = False

        Try
            If e.RowIndex <> -1 AndAlso e.Button = MouseButtons.Left Then
                ReplaceAssignments(CType(DgvApplications.SelectedRows(0).DataBoundItem, DataRowView).Row)
            End If
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Me.Cursor = Cursors.Default
        ChangeUIState(True)
        DgvApplications.Enabled = True

    End Sub

    ''' <summary>
    ''' Restores the alternating color after the hover highlight: even rows white, odd rows light
    ''' gray, so row 3 goes light gray.
    ''' </summary>
    Private Sub DgvApplications_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DgvApplications.CellMouseLeave

        If e.RowIndex >= 0 Then
            If e.RowIndex Mod 2 = 0 Then
                DgvApplications.Rows(e.RowIndex).DefaultCellStyle.BackColor = System.Drawing.Color.White
            Else
                DgvApplications.Rows(e.RowIndex).DefaultCellStyle.BackColor = System.Drawing.Color.LightGray
            End If
        End If
    End Sub

    Private Sub DgvApplications_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvApplications.CellMouseMove
        ' Do not highlight headers
        If e.RowIndex >= 0 Then
            ' Hover highlight; CellMouseLeave puts the alternating color back.
            DgvApplications.Rows(e.RowIndex).DefaultCellStyle.BackColor = System.Drawing.Color.SteelBlue
        End If
    End Sub

    ''' <summary>
    ''' Same selection rule that ChangeUIState applies when it re-enables these buttons.
    ''' </summary>
    Private Sub DgvApplications_SelectionChanged(sender As Object, e As EventArgs) Handles DgvApplications.SelectionChanged

        ' Enable or disable the show categories button regarding the selection
        BtnShowCategories.Enabled = DgvApplications.SelectedRows.Count > 0
        BtnDeleteApps.Enabled = DgvApplications.SelectedRows.Count > 0
        BtnDeleteAssignments.Enabled = DgvApplications.SelectedRows.Count > 0

    End Sub

    ''' <summary>
    ''' Marks the form closed first, so a pending DisplayApplications skips refilling the table.
    ''' Errors are ignored so that closing always goes ahead.
    ''' </summary>
    Private Sub FrmAppManager_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        Try
            _formClosed = True

            If Not _appExpendedInfoThread Is Nothing Then
                If _appExpendedInfoThread.IsAlive Then
                    _appExpendedInfoThread.Abort()
                    _appExpendedInfoThread = Nothing
                End If
            End If

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Opens the utility's help page through FrmSettings.StartNewProcess.
    ''' </summary>
    Private Sub LnkLblMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles LnkLblMoreInfo.LinkClicked

        Dim uriString As String = "https://rallatix.com/intune-application-manager-utility"
        FrmSettings.StartNewProcess(uriString)

    End Sub

#End Region

End Class
End Namespace
