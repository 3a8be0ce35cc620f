' Dialog that connects to a site database, either as the signed-in account or with a typed login,
' scans it for managed applications matching the filter list given to the constructor, and shows
' the matches in a grid where the user ticks products. The constructor fills the two option combos
' and the connection fields from CoreSettings, and the public properties read those controls back.
' A query clears earlier results, scans through ScanSCCM and redraws the grid with DisplayData.
' SaveConnectionInfo copies the connection fields into the settings only after a scan has
' completed. OK copies the ticked product names into SelectedApplications before the dialog
' closes.
Imports System.ComponentModel
Imports System.Data
Imports VellaRix
Imports TorvaDex
Imports ElleVanManagedApp
Imports LanviNor
Imports SoltaTo

Public Class FrmSccmManagedAppDisplayer

#Region "CheckComboBox Strings"
    'Status for New Products
    Private Const _deleteShortcutForUpdate As String = "Delete Desktop Shortcut(s)"
    Private Const _disableUpdaterForUpdate As String = "Disable self-updater"
    Private Const _createLogForUpdate As String = "Create install logs"
    Private Const _killForUpdate As String = "Auto kill conflicting processes before installing the update"
    Private Const _skipForUpdate As String = "Skip installation if conflicting processes are running"

    'Status for Installed Products
    Private Const _deleteShortcutForApplications As String = "Delete Desktop Shortcut(s)"
    Private Const _disableUpdaterForApplications As String = "Disable self-updater"
    Private Const _createLogForApplications As String = "Create install logs"
    Private Const _addProcessForApplications As String = "Add process(s) in install behavior"
    Private Const _killForApplications As String = "Auto kill conflicting processes before installing the application"
    Private Const _skipForApplications As String = "Skip installation if conflicting processes are running"
#End Region

#Region "Enumeration"

    ''' <summary>
    ''' Kept separate from Enums.ScanSccmAuthMethod; the constructor and SaveConnectionInfo
    ''' map between the two through the radio buttons.
    ''' </summary>
    Public Enum AuthenticationMethod
        ConnectedUser
        ProvidedCredentials
    End Enum

#End Region

#Region "Fields"

    Private _ConnectionSuccessfull As Boolean = False
    ''' <summary>
    ''' The filter list from the constructor. It is the same list instance the caller passed, and
    ''' the scan uses it as its search input.
    ''' </summary>
    Private _ApplicationFilters As New List(Of SccmManagedApp)
    ''' <summary>
    ''' Scan results that DisplayData renders. The exclude checkbox only hides rows and leaves this
    ''' list intact.
    ''' </summary>
    Private _FoundApplications As New List(Of SccmManagedApp)
    ''' <summary>
    ''' Filled by SetSelectedApplications when OK is clicked. It holds product names only, read from
    ''' the grid rows.
    ''' </summary>
    Private _SelectedApplications As New List(Of String)
    Private _Settings As CoreSettings

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Default class constructor.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Class constructor.
    ''' </summary>
    ''' <param name="managedApps"></param>
    ''' <param name="settings"></param>
    Public Sub New(managedApps As List(Of SccmManagedApp), ByRef settings As CoreSettings)

        ' This call is required by the designer.
        InitializeComponent()

        'Status for New Products
        ChkCmbBxUpdates.AddItem(_deleteShortcutForUpdate, settings.AutoEnrollDeleteShortcutsForUpdates)
        ' Each option starts ticked or not according to its matching auto-enroll setting.
        ChkCmbBxUpdates.AddItem(_disableUpdaterForUpdate, settings.AutoEnrollDisableUpdaterForUpdates)
        ChkCmbBxUpdates.AddItem(_createLogForUpdate, settings.AutoEnrollCreateLogForUpdates)
        ChkCmbBxUpdates.AddItem(_killForUpdate, settings.AutoEnrollKillProcessForUpdates)
        ChkCmbBxUpdates.AddItem(_skipForUpdate, settings.AutoEnrollSkipInstallForUpdates)

        ' metadata autopublish
        ChkBxAutoEnrollMetadataOnlyThreshold.Checked = settings.AutoEnrollUnderThresholdAsMetadataOnly

        'Status for Installed Products
        ChkCmbBxApplications.AddItem(_deleteShortcutForApplications, settings.AutoEnrollDeleteShortcutsForApplications)
        ChkCmbBxApplications.AddItem(_disableUpdaterForApplications, settings.AutoEnrollDisableUpdaterForApplications)
        ChkCmbBxApplications.AddItem(_createLogForApplications, settings.AutoEnrollCreateLogForApplications)
        ChkCmbBxApplications.AddItem(_addProcessForApplications, settings.AutoEnrollAddProcessForApplications)
        ChkCmbBxApplications.AddItem(_killForApplications, settings.AutoEnrollKillProcessForApplications)
        ChkCmbBxApplications.AddItem(_skipForApplications, settings.AutoEnrollSkipInstallForApplications)

        ' Kept so SaveConnectionInfo can write the connection fields back into this settings
        ' object.
        ScanSettings = settings

        txtBxServerName.Text = settings.ScanSccmServerName
        txtBxDbName.Text = settings.ScanSccmDatabaseName
        ' Any stored method other than CurrentUser selects the credentials radio button, and the
        ' stored login and password are loaded only in that case. Setting Checked raises the radio
        ' handlers, which enable or disable the login boxes and rerun ValidateData.
        If settings.ScanSccmConnectionMethod = Enums.ScanSccmAuthMethod.CurrentUser Then
            rdBtnConnectAsCurrentUser.Checked = True
            rdBtnWithCredentials.Checked = False
        Else
            rdBtnConnectAsCurrentUser.Checked = False
            rdBtnWithCredentials.Checked = True
            txtBxLogin.Text = settings.ScanSccmUsername
            txtBxPassword.Text = settings.ScanSccmPassword
        End If

        ' Assigned by reference, so the scan searches with the caller's list instance rather than
        ' a copy.
        _ApplicationFilters = managedApps
    End Sub

#End Region

#Region "Properties"

    Public Property AutoEnrollUpdates As Boolean
        Get
            Return ChkBxAutoEnrollUpdates.Checked
        End Get
        Set(value As Boolean)
            ChkBxAutoEnrollUpdates.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Reads the spinner as an Integer. The setter clamps into 1..10000: for example, 0 becomes 1,
    ''' 25000 becomes 10000 and 50 stays 50.
    ''' </summary>
    Public Property AutoEnrollUpdatesThreshold As Integer
        Get
            Return Convert.ToInt32(NupAutoEnrollUpdates.Value)
        End Get
        Set(value As Integer)
            NupAutoEnrollUpdates.Value = Math.Max(Math.Min(value, 10000), 1)
        End Set
    End Property

    ''' <summary>
    ''' Only updates have this metadata-only option; applications have no counterpart.
    ''' </summary>
    Public ReadOnly Property AutoEnrollAsMetadataWhenUnderThreshold As Boolean
        Get
            Return ChkBxAutoEnrollMetadataOnlyThreshold.Checked
        End Get
    End Property

    ''' <summary>
    ''' Each option property reports whether its labelled item is ticked. The item is looked up by
    ''' the same constant the constructor used to add it.
    ''' </summary>
    Public ReadOnly Property DeleteShortcutForUpdates As Boolean
        Get
            Return ChkCmbBxUpdates.GetItemState(_deleteShortcutForUpdate)
        End Get
    End Property

    Public ReadOnly Property DisableUpdaterForUpdates As Boolean
        Get
            Return ChkCmbBxUpdates.GetItemState(_disableUpdaterForUpdate)
        End Get
    End Property

    Public ReadOnly Property CreateLogForUpdates As Boolean
        Get
            Return ChkCmbBxUpdates.GetItemState(_createLogForUpdate)
        End Get
    End Property

    Public ReadOnly Property KillForUpdates As Boolean
        Get
            Return ChkCmbBxUpdates.GetItemState(_killForUpdate)
        End Get
    End Property

    Public ReadOnly Property SkipForUpdates As Boolean
        Get
            Return ChkCmbBxUpdates.GetItemState(_skipForUpdate)
        End Get
    End Property

    Public Property AutoEnrollApplications As Boolean
        Get
            Return ChkBxAutoEnrollApplications.Checked
        End Get
        Set(value As Boolean)
            ChkBxAutoEnrollApplications.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' Same clamp as the update threshold: values below 1 rise to 1 and values above 10000 fall to
    ''' 10000.
    ''' </summary>
    Public Property AutoEnrollApplicationsThreshold As Integer
        Get
            Return Convert.ToInt32(NupAutoEnrollApplications.Value)
        End Get
        Set(value As Integer)
            NupAutoEnrollApplications.Value = Math.Max(Math.Min(value, 10000), 1)
        End Set
    End Property

    Public ReadOnly Property DeleteShortcutForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_deleteShortcutForApplications)
        End Get
    End Property

    Public ReadOnly Property DisableUpdaterForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_disableUpdaterForApplications)
        End Get
    End Property

    Public ReadOnly Property CreateLogForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_createLogForApplications)
        End Get
    End Property

    Public ReadOnly Property AddProcessForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_addProcessForApplications)
        End Get
    End Property

    Public ReadOnly Property KillForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_killForApplications)
        End Get
    End Property

    Public ReadOnly Property SkipForApplications As Boolean
        Get
            Return ChkCmbBxApplications.GetItemState(_skipForApplications)
        End Get
    End Property

    Private Property ConnectionSuccessfull As Boolean
        Get
            Return _ConnectionSuccessfull
        End Get
        Set(value As Boolean)
            _ConnectionSuccessfull = value
        End Set
    End Property

    Private Property ServerName As String
        Get
            Return txtBxServerName.Text
        End Get
        Set(value As String)
            txtBxServerName.Text = value
        End Set
    End Property

    Private Property DbName As String
        Get
            Return txtBxDbName.Text
        End Get
        Set(value As String)
            txtBxDbName.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or an empty string leaves the current text in place, so clearing the collection goes
    ''' through BtnRemoveDeviceCollection instead.
    ''' </summary>
    Public Property DeviceCollection As String
        Get
            Return TxtBxDeviceCollectionID.Text
        End Get
        Set(value As String)
            If Not String.IsNullOrEmpty(value) Then TxtBxDeviceCollectionID.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Derived only from the radio buttons: if the current-user button is not checked, the method
    ''' counts as provided credentials.
    ''' </summary>
    Private Property ConnectAs As AuthenticationMethod
        Get
            If rdBtnConnectAsCurrentUser.Checked Then
                Return AuthenticationMethod.ConnectedUser
            Else
                Return AuthenticationMethod.ProvidedCredentials
            End If
        End Get
        Set(value As AuthenticationMethod)
            ' A value outside the two enum members changes nothing.
            If value = AuthenticationMethod.ConnectedUser Then
                rdBtnConnectAsCurrentUser.Checked = True
            ElseIf value = AuthenticationMethod.ProvidedCredentials Then
                rdBtnWithCredentials.Checked = True
            End If
        End Set
    End Property

    Private Property Login As String
        Get
            Return txtBxLogin.Text
        End Get
        Set(value As String)
            txtBxLogin.Text = value
        End Set
    End Property

    Private Property Password As String
        Get
            Return txtBxPassword.Text
        End Get
        Set(value As String)
            txtBxPassword.Text = value
        End Set
    End Property

    Private ReadOnly Property ApplicationFilters As List(Of SccmManagedApp)
        Get
            Return _ApplicationFilters
        End Get
    End Property

    Private ReadOnly Property FoundApplications As List(Of SccmManagedApp)
        Get
            Return _FoundApplications
        End Get
    End Property

    Public ReadOnly Property SelectedApplications As List(Of String)
        Get
            Return _SelectedApplications
        End Get
    End Property

    Private Property ScanSettings As CoreSettings
        Get
            Return _Settings
        End Get
        Set(value As CoreSettings)
            _Settings = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Times the scan with a Stopwatch and logs the elapsed time at Information level. It first
    ''' asks the helper whether installed-software data is available, then passes that flag to the
    ''' search along with the filters and the collection ID. The search result is returned
    ''' unchanged. The method is Shared and works only from its arguments, not from form state.
    ''' </summary>
    Public Shared Function ScanSCCM(ByRef sqlHlp As SqlHelper, ByRef appList As List(Of SccmManagedApp), collectionID As String) As List(Of SccmManagedApp)
        Dim watch As New Stopwatch
        watch.Start()
        Dim software As New List(Of SccmManagedApp)
        Dim installedSoftwareAvailable As Boolean = sqlHlp.IsInstalledSoftwareAvailable()
        Dim search As List(Of SccmManagedApp) = sqlHlp.SearchManagedApplicationsInSCCM(appList, collectionID, installedSoftwareAvailable)
        watch.Stop()
        Logger.Write($"SCCM Application Scan Runtime: {watch.Elapsed}", Logger.Severity.Information)

        Return search
    End Function

    Private Sub DisplayData()
        ' Clearing first means each call rebuilds the grid from FoundApplications. It also hides
        ' the waiting label that btnQuery_Click showed.
        dgvProducts.Rows.Clear()
        dgvProducts.Refresh()
        lblWaiting.Visible = False

        Dim rowIndex As Integer = 0

        Try
            For Each mApp As SccmManagedApp In FoundApplications
                Try
                    ' With the exclude box ticked, apps already marked IsSelected get no row, so
                    ' they cannot reach SelectedApplications on OK.
                    If ChkBxExcludeAlreadyEnabledProducts.Checked Then
                        If mApp.IsSelected Then
                            Continue For
                        End If
                    End If
                    ' Rows.Add returns the new row's index, and the next lines use it to fill the
                    ' cells by column name. If filling fails, the row stays as added and the loop
                    ' goes on to the next app.
                    rowIndex = Me.dgvProducts.Rows.Add()
                    Me.dgvProducts.Rows(rowIndex).Cells("Selected").Value = mApp.IsSelected
                    Me.dgvProducts.Rows(rowIndex).Cells("Product").Value = mApp.ApplicationName
                    Me.dgvProducts.Rows(rowIndex).Cells("Vendor").Value = mApp.VendorName
                    Me.dgvProducts.Rows(rowIndex).Cells("Count").Value = mApp.Count
                    Me.dgvProducts.Rows(rowIndex).Cells("Filter").Value = mApp.SqlIncludeFilter
                Catch ex As Exception
                End Try
            Next
            ' Sorting by product name happens after all rows are in, so row 0 is the
            ' alphabetically first product. Selecting it gives the space-bar toggle in
            ' dgvProducts_KeyPress a row to act on at once. The count check avoids indexing row 0
            ' of an empty grid.
            If dgvProducts.Rows.Count <> 0 Then
                dgvProducts.Sort(Me.dgvProducts.Columns("Product"), System.ComponentModel.ListSortDirection.Ascending)
                dgvProducts.ClearSelection()
                dgvProducts.Rows(0).Selected = True
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds SelectedApplications from the rows now in the grid. A product name is added only
    ''' when its Selected cell equals True, and rows that throw during the check are skipped.
    ''' Because the list is cleared first, a second call gives the same result rather than
    ''' duplicates.
    ''' </summary>
    Private Sub SetSelectedApplications()
        Try
            SelectedApplications.Clear()
            For Each row As DataGridViewRow In dgvProducts.Rows
                Try
                    If row.Cells("Selected").Value = True Then
                        SelectedApplications.Add(row.Cells("Product").Value.ToString())
                    End If
                Catch ex As Exception
                End Try
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds one ExportedData per grid row by parsing the cell text. Selected must read as True or
    ''' False and Count as a whole number: a row with True and 42 parses, while a row with an empty
    ''' cell fails to parse and is left out. The filter column is not exported.
    ''' </summary>
    Private Function GetExportedDataCollection() As List(Of ExportedData)
        Dim result As New List(Of ExportedData)

        For Each row As DataGridViewRow In dgvProducts.Rows
            Try
                Dim data As New ExportedData With {.IsSelected = Boolean.Parse(CStr(row.Cells("selected").Value)), .Product = CStr(row.Cells("product").Value), .Vendor = CStr(row.Cells("vendor").Value), .Count = Integer.Parse(CStr(row.Cells("count").Value))}
                result.Add(data)
            Catch ex As Exception
            End Try
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds a helper from the server and database boxes and connects. The current-user path
    ''' passes two empty strings in place of a login and password. The connection state is left for
    ''' callers to check.
    ''' </summary>
    Private Function GetSqlHelper() As TorvaDex.SqlHelper
        Dim sqlHlp As New TorvaDex.SqlHelper(txtBxServerName.Text, txtBxDbName.Text)
        If ConnectAs = AuthenticationMethod.ProvidedCredentials Then
            sqlHlp.Connect(txtBxLogin.Text, txtBxPassword.Text)
        Else
            sqlHlp.Connect(String.Empty, String.Empty)
        End If
        Return sqlHlp
    End Function

    ''' <summary>
    ''' Does nothing until a query has completed a scan, so the settings only receive values from a
    ''' connection that worked. With the current-user button checked, the stored login and password
    ''' are blanked rather than kept.
    ''' </summary>
    Public Sub SaveConnectionInfo()
        Try
            If ConnectionSuccessfull Then
                ScanSettings.ScanSccmServerName = txtBxServerName.Text
                ScanSettings.ScanSccmDatabaseName = txtBxDbName.Text
                ' Maps the radio button back to the settings enum, reversing the constructor's
                ' mapping.
                ScanSettings.ScanSccmConnectionMethod = If(rdBtnConnectAsCurrentUser.Checked, Enums.ScanSccmAuthMethod.CurrentUser, Enums.ScanSccmAuthMethod.SqlUser)
                If rdBtnWithCredentials.Checked Then
                    ScanSettings.ScanSccmUsername = txtBxLogin.Text
                    ScanSettings.ScanSccmPassword = txtBxPassword.Text
                Else
                    ScanSettings.ScanSccmUsername = String.Empty
                    ScanSettings.ScanSccmPassword = String.Empty
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Enables the query button only when server and database are non-blank and the chosen method
    ''' is complete. Current user needs nothing more, while credentials need both login and password
    ''' to be non-blank. For example, server and database filled, credentials chosen and an empty
    ''' password gives False.
    ''' </summary>
    Private Sub ValidateData()
        Dim valueServerName As Boolean = Not String.IsNullOrWhiteSpace(txtBxServerName.Text)
        Dim valueDbName As Boolean = Not String.IsNullOrWhiteSpace(txtBxDbName.Text)
        Dim valueWhere As Boolean = rdBtnConnectAsCurrentUser.Checked OrElse (rdBtnWithCredentials.Checked AndAlso Not String.IsNullOrWhiteSpace(txtBxLogin.Text) AndAlso Not String.IsNullOrWhiteSpace(txtBxPassword.Text))
        btnQuery.Enabled = If(Not valueServerName OrElse Not valueDbName, False, valueWhere)
    End Sub

    ''' <summary>
    ''' Opens a collection picker over a freshly connected helper, seeded with the current ID. Only
    ''' an OK result replaces the ID text. Errors are logged and not shown to the user.
    ''' </summary>
    Private Sub BtnGetCollections_Click(sender As Object, e As EventArgs) Handles BtnGetCollections.Click
        Try
            Dim sqlHlp As SqlHelper = GetSqlHelper()

            Dim frmCollectionDisplayer As New FrmSccmCollectionDisplayer(sqlHlp, TxtBxDeviceCollectionID.Text)
            If frmCollectionDisplayer.ShowDialog() = DialogResult.OK Then
                TxtBxDeviceCollectionID.Text = frmCollectionDisplayer.SelectedID
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while querying SCCM for a list of Computer collection: {ex.Message}", Logger.Severity.Errors)
        End Try
    End Sub

    Private Sub BtnRemoveDeviceCollection_Click(sender As Object, e As EventArgs) Handles BtnRemoveDeviceCollection.Click
        TxtBxDeviceCollectionID.Clear()
    End Sub

    Private Sub btnQuery_Click(sender As Object, e As EventArgs) Handles btnQuery.Click
        ' The scan runs on the UI thread, so the waiting label is placed over the grid and painted
        ' with Refresh before the blocking work starts.
        Me.Cursor = Cursors.WaitCursor
        lblWaiting.Text = My.Resources.Info_CollectingData
        ' Centring example: a grid at X 10 with width 600 and a label 200 wide gives X = 10 + (600
        ' - 200) / 2 = 210. The same arithmetic sets Y.
        lblWaiting.Location = New Point(CInt(dgvProducts.Location.X + ((dgvProducts.Width - lblWaiting.Width) / 2)), CInt(dgvProducts.Location.Y + ((dgvProducts.Height - lblWaiting.Height) / 2)))
        lblWaiting.Visible = True
        lblWaiting.Refresh()

        ' Old results and the success flag are cleared before connecting, so a failed query leaves
        ' an empty grid and SaveConnectionInfo inactive.
        FoundApplications.Clear()
        ConnectionSuccessfull = False
        Dim sqlHlp As SqlHelper = GetSqlHelper()
        ' Only an open connection is scanned. Otherwise an error box is shown and no scan runs.
        If sqlHlp.ConnectionState = ConnectionState.Open Then
            Try
                Dim appList As List(Of String) = New List(Of String)
                Dim collectionId As String = TxtBxDeviceCollectionID.Text

                Dim found As List(Of SccmManagedApp) = ScanSCCM(sqlHlp, ApplicationFilters, collectionId)
                FoundApplications.AddRange(found)
                ' Only set after a scan completes. SaveConnectionInfo persists nothing until this
                ' is True, and each new query resets it before connecting.
                ConnectionSuccessfull = True
            Catch ex As Exception
                Logger.Write($"{My.Resources.Err_ScanSCCM}{ex.Message}", Logger.Severity.Errors)
                MessageBox.Show($"{My.Resources.Err_ScanSCCM}{ex.Message}", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        Else
            MessageBox.Show(My.Resources.Err_ConnectingToSccmDb, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Runs on every path, redrawing the grid from whatever FoundApplications now holds and
        ' hiding the waiting label.
        DisplayData()
        Me.Cursor = Cursors.Default
    End Sub

    Private Sub btnExportToCsv_Click(sender As Object, e As EventArgs) Handles btnExportToCsv.Click
        Dim sfDialog As New SaveFileDialog
        sfDialog.Filter = "All Files|*.*|CSV Files|*.csv"
        ' FilterIndex is 1-based, so 2 preselects the CSV filter.
        sfDialog.FilterIndex = 2
        ' Slashes and colons from the short date and time strings become underscores, because
        ' Windows file names cannot contain them.
        sfDialog.FileName = $"RallaTix-{DateTime.Now.ToShortDateString().Replace("/", "_")}-{DateTime.Now.ToShortTimeString().Replace(":", "_")}.csv"
        If sfDialog.ShowDialog() = DialogResult.OK Then
            Try
                ' Exports the grid as currently shown, so rows hidden by the exclude box are not
                ' written.
                CsvHelper.SaveCsvReport(sfDialog.FileName, GetExportedDataCollection())
            Catch ex As Exception
                MessageBox.Show($"{My.Resources.Err_ExportToFile} {ex.Message}", String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Ticks every row now in the grid. Hidden excluded apps are unaffected, and the change reaches
    ''' SelectedApplications only on OK.
    ''' </summary>
    Private Sub btnSelectAll_Click(sender As Object, e As EventArgs) Handles btnSelectAll.Click
        Try
            For Each row As DataGridViewRow In dgvProducts.Rows
                row.Cells("Selected").Value = True
            Next
        Catch ex As Exception
        End Try
    End Sub

    Private Sub btnUnselectAll_Click(sender As Object, e As EventArgs) Handles btnUnselectAll.Click
        Try
            For Each row As DataGridViewRow In dgvProducts.Rows
                row.Cells("Selected").Value = False
            Next
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Reads the ticks into SelectedApplications before setting DialogResult, so the list is ready
    ''' when the dialog returns OK.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        SetSelectedApplications()
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' Disables the login boxes and reruns ValidateData so that btnQuery follows the new choice.
    ''' </summary>
    Private Sub rdBtnConnectAsCurrentUser_CheckedChanged(sender As Object, e As EventArgs) Handles rdBtnConnectAsCurrentUser.CheckedChanged
        txtBxLogin.Enabled = False
        txtBxPassword.Enabled = False
        ValidateData()
    End Sub

    Private Sub rdBtnWithCredentials_CheckedChanged(sender As Object, e As EventArgs) Handles rdBtnWithCredentials.CheckedChanged
        txtBxLogin.Enabled = True
        txtBxPassword.Enabled = True
        ValidateData()
    End Sub

    ''' <summary>
    ''' Every edit to a connection field revalidates, keeping btnQuery enabled only while the inputs
    ''' are complete.
    ''' </summary>
    Private Sub txtBxServerName_TextChanged(sender As Object, e As EventArgs) Handles txtBxServerName.TextChanged
        ValidateData()
    End Sub

    Private Sub txtBxDbName_TextChanged(sender As Object, e As EventArgs) Handles txtBxDbName.TextChanged
        ValidateData()
    End Sub

    Private Sub txtBxLogin_TextChanged(sender As Object, e As EventArgs) Handles txtBxLogin.TextChanged
        ValidateData()
    End Sub

    Private Sub txtBxPassword_TextChanged(sender As Object, e As EventArgs) Handles txtBxPassword.TextChanged
        ValidateData()
    End Sub

    ''' <summary>
    ''' Space toggles the Selected tick on every highlighted row at once, so a multi-row selection
    ''' can be flipped from the keyboard.
    ''' </summary>
    Private Sub dgvProducts_KeyPress(sender As Object, e As KeyPressEventArgs) Handles dgvProducts.KeyPress
        If CStr(e.KeyChar) = " " AndAlso dgvProducts.SelectedRows IsNot Nothing Then
            For Each dataGridRow As DataGridViewRow In dgvProducts.SelectedRows
                dataGridRow.Cells("Selected").Value = Not dataGridRow.Cells("Selected").Value
            Next
        End If
    End Sub

    ''' <summary>
    ''' Double-clicking any cell toggles that row's tick. A double-click on the header gives a row
    ''' index of -1, and the failed lookup is swallowed.
    ''' </summary>
    Private Sub dgvProducts_CellDoubleClick(sender As Object, e As DataGridViewCellEventArgs) Handles dgvProducts.CellDoubleClick
        Try
            dgvProducts.Rows(e.RowIndex).Cells("Selected").Value = Not dgvProducts.Rows(e.RowIndex).Cells("Selected").Value
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' The threshold, the metadata-only option and the update options can be edited only while
    ''' auto-enroll for updates is ticked.
    ''' </summary>
    Private Sub ChkBxAutoEnrollUpdates_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxAutoEnrollUpdates.CheckedChanged
        NupAutoEnrollUpdates.Enabled = ChkBxAutoEnrollUpdates.Checked
        ChkBxAutoEnrollMetadataOnlyThreshold.Enabled = ChkBxAutoEnrollUpdates.Checked
        ChkCmbBxUpdates.Enabled = ChkBxAutoEnrollUpdates.Checked
    End Sub

    ''' <summary>
    ''' The same gating applies to applications, which have no metadata-only option.
    ''' </summary>
    Private Sub ChkBxAutoEnrollApplications_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxAutoEnrollApplications.CheckedChanged
        NupAutoEnrollApplications.Enabled = ChkBxAutoEnrollApplications.Checked
        ChkCmbBxApplications.Enabled = ChkBxAutoEnrollApplications.Checked
    End Sub

    ''' <summary>
    ''' Keeps kill and skip from both being ticked. When both are on, skip is set to Not
    ''' killChecked, which is False, so kill wins. For example, ticking skip while kill is on clears
    ''' skip again at once.
    ''' </summary>
    Private Sub ChkCmbBxUpdates_SelectionChanged() Handles ChkCmbBxUpdates.SelectionChanged
        Try
            Dim killChecked As Boolean = ChkCmbBxUpdates.GetItemState(_killForUpdate)
            Dim skipChecked As Boolean = ChkCmbBxUpdates.GetItemState(_skipForUpdate)
            If killChecked AndAlso skipChecked Then
                ChkCmbBxUpdates.SelectItem(_skipForUpdate, Not killChecked)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same rule for the application options: kill wins over skip.
    ''' </summary>
    Private Sub ChkCmbBxApplications_SelectionChanged() Handles ChkCmbBxApplications.SelectionChanged
        Try
            Dim killChecked As Boolean = ChkCmbBxApplications.GetItemState(_killForApplications)
            Dim skipChecked As Boolean = ChkCmbBxApplications.GetItemState(_skipForApplications)
            If killChecked AndAlso skipChecked Then
                ChkCmbBxApplications.SelectItem(_skipForApplications, Not killChecked)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Re-renders from FoundApplications, so toggling the box needs no new query. Rows are rebuilt
    ''' from each app's IsSelected, so grid ticks not yet confirmed with OK are replaced.
    ''' </summary>
    Private Sub ChkBxExcludeAlreadyEnabledProducts_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxExcludeAlreadyEnabledProducts.CheckedChanged
        DisplayData()
    End Sub

    Private Sub FrmSccmManagedAppDisplayer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    End Sub

    ''' <summary>
    ''' Opens the help page with the system's default handler. A failure to launch is shown in a
    ''' message box.
    ''' </summary>
    Private Sub link_SCCMScanPermissionsMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_SCCMScanPermissionsMoreInfo.LinkClicked
        Try
            Process.Start("https://docs.product.example/minimum-permissions-required-to-scan-the-sccm-database-for-managed-applications")
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Same launch-and-report pattern as the other help links.
    ''' </summary>
    Private Sub link_AutoScanMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_AutoScanMoreInfo.LinkClicked
        Try
            Process.Start("https://docs.product.example/auto-enroll-products")
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub link_SiteDatabaseMoreInfo_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_SiteDatabaseMoreInfo.LinkClicked
        Try
            Process.Start("https://docs.product.example/ui-doc-site-database-for-scan")
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub link_AutoPubMetadata_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles link_AutoPubMetadata.LinkClicked
        Try
            Process.Start("http://docs.product.example/auto-enable-metadata-only")
        Catch ex As Exception
            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub
End Class
