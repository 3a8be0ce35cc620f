' Shows a set of software distribution packages in a filterable grid, one row per package built
' from its first installable item, and lets the user open links, look for a local copy of a
' package file, view applicability rules, and copy or export rows. The constructor creates the
' DataTable behind BindingSource1, and the Shown handler fills it along with the vendor and
' product combo boxes. Changes to those combo boxes or to the title box rebuild a LIKE filter on
' the binding source. Right-clicks build two context menus whose click handlers read back a column
' name, or a row and column pair, stored in Tag properties. Clicking the FileSize header replaces
' the binding source's data source with a sorted view, and each click reverses the direction.
Imports System.ComponentModel
Imports System.Text
Imports Microsoft.UpdateServices.Administration
Imports AlroRex
Imports RallaTix_CsvFactory
Imports CylaTra
Imports VellaRix
Imports TordeNia.Wsus
Imports My.Resources

Namespace ObmeRen
''' <summary>
''' A package is stored in the hidden-from-export SdpObj column next to its display strings, so
''' handlers can reach the package object from any grid row.
''' </summary>
Public Class FrmSdpDetailsViewer
  ''' <summary>
  ''' Tag of the "Default View" menu item; it must differ from every column name, because other menu
  ''' tags are column names.
  ''' </summary>
  Private Const DEFAULT_VIEW As String = "DefaultView"
  ''' <summary>
  ''' Compared against a lower-cased title, so this value must stay all lower case.
  ''' </summary>
  Private Const _prependString As String = "baseinstallonlynotforupdating_"
  Private _sdpTable As DataTable
  Private ReadOnly Property PackageList As List(Of SoftwareDistributionPackage)
  ''' <summary>
  ''' The order applied by the next FileSize header click; it starts Descending and flips after each
  ''' click.
  ''' </summary>
  Private Property FileSizeSortOrder As SortOrder = SortOrder.Descending
  ''' <summary>
  ''' Root folder searched recursively for package files; when empty, the search is skipped with a
  ''' warning.
  ''' </summary>
  Private ReadOnly Property ContentFolder As String = String.Empty

  ''' <summary>
  ''' Only creates and binds the table and stores the arguments; rows are filled later, when the
  ''' form is first shown.
  ''' </summary>
  Public Sub New(ByVal sdpList As List(Of SoftwareDistributionPackage),
                 ByVal header As String,
                 ByVal localContentFolder As String)
    InitializeComponent()
    ' Adding the table to DataSet1 and naming it as the DataMember binds the grid to it through
    ' BindingSource1.
    _sdpTable = DataSet1.Tables.Add("SDPs")
    BindingSource1.DataMember = _sdpTable.TableName
    InitializeDataTable()
    _PackageList = sdpList
    LblHeader.Text = header
    _ContentFolder = localContentFolder
  End Sub

  ''' <summary>
  ''' Reads only the first installable item; any other item type, or an exception, gives an empty
  ''' string.
  ''' </summary>
  Private Function GetCommandLine(ByRef sdp As SoftwareDistributionPackage) As String
    Dim commandLineText As String = String.Empty
    Try
      Select Case sdp.InstallableItems(0).GetType()
        Case GetType(WindowsInstallerItem)
          commandLineText = DirectCast(sdp.InstallableItems(0), WindowsInstallerItem).InstallCommandLine
          ' Installer command lines get the quiet switch, with a space only when there is existing
          ' text: "REBOOT=R" becomes "REBOOT=R /qn", and an empty line becomes "/qn".
          commandLineText += If(Not String.IsNullOrEmpty(commandLineText), " /qn", "/qn")
        Case GetType(WindowsInstallerPatchItem)
          commandLineText = DirectCast(sdp.InstallableItems(0), WindowsInstallerPatchItem).InstallCommandLine
          commandLineText += If(Not String.IsNullOrEmpty(commandLineText), " /qn", "/qn")
        Case GetType(CommandLineItem)
          ' Command-line items return their arguments unchanged, with no switch added.
          commandLineText = DirectCast(sdp.InstallableItems(0), CommandLineItem).Arguments
      End Select

    Catch ex As Exception
      Logger.WriteException("getting the commandLine of an SDP", ex, Logger.Severity.Errors, "", False)
    End Try

    Return commandLineText
  End Function

  ''' <summary>
  ''' Turns a Base64 digest into lower-case hex, for example "AAE=" decodes to bytes 0 and 1 and
  ''' gives "0001"; invalid Base64 throws FormatException to the caller.
  ''' </summary>
  Private Function FormatDigest(ByVal base64Digest As String) As String
    If Not String.IsNullOrEmpty(base64Digest) Then
      Dim bytes As Byte() = Convert.FromBase64String(base64Digest)
      Dim sb As New StringBuilder()
      For Each digestByte As Byte In bytes
        sb.Append(digestByte.ToString("x2"))  ' "x2" formats each byte as two lower-case hexadecimal digits
      Next
      Return sb.ToString()
    End If

    Return String.Empty
  End Function

  ''' <summary>
  ''' Reports the result in a message box only; an empty path from the search fails File.Exists and
  ''' leads to the warning naming the root folder.
  ''' </summary>
  Private Sub RetrieveLocalContentFile(ByVal contentFolderPath As String,
                                       ByVal packageFileName As String,
                                       ByVal packageDigest As String)
    Dim localContentFile As String = GetLocalBinaryFolderPath(contentFolderPath, packageFileName, packageDigest)
    If IO.File.Exists(localContentFile) Then
      MessageBox.Show($"{InfoMsg_FileFoundInLocalContentFolder}{vbCrLf}{localContentFile}",
                      "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
    Else
      MessageBox.Show($"{WarningMsg_FileNotFoundInLocalContentFolder}{vbCrLf}{contentFolderPath}",
                      "Warning", MessageBoxButtons.OK, MessageBoxIcon.Warning)
    End If
  End Sub

  ''' <summary>
  ''' Looks for files with this exact name anywhere under rootFolder and returns the full path of
  ''' the first one whose digest equals expectedDigest, or an empty string.
  ''' </summary>
  Private Shared Function GetLocalBinaryFolderPath(ByVal rootFolder As String,
                                                   ByVal packageFileName As String,
                                                   ByVal expectedDigest As String) As String
    If Not String.IsNullOrEmpty(rootFolder) Then
      Logger.Write($"Searching {packageFileName} in {rootFolder} or one of its subfolders…", Logger.Severity.Information)
      Dim di As New IO.DirectoryInfo(rootFolder)
      Dim foundFiles() As IO.FileInfo = di.GetFiles(packageFileName, IO.SearchOption.AllDirectories)
      ' A single match is still rejected when its digest differs.
      If foundFiles.Length = 1 Then
        ' Found only one file. OK, see if the hash is what is expected. If yes, use it.
        Dim actualDigest As String = VelverenSecurity.GetDigest(foundFiles(0).FullName)
        If actualDigest = expectedDigest Then
          Return foundFiles(0).FullName
        Else
          Logger.Write($"Digest of {foundFiles(0).FullName} doesn't match the expected digest.",
                       Logger.Severity.Warning)
          Logger.Write($"Actual digest: [{actualDigest}], expected digest: [{expectedDigest}]", Logger.Severity.Debug)
        End If
      ElseIf foundFiles.Length = 0 Then
        Logger.Write($"Can not find {packageFileName} in local content repository, will download instead",
                     Logger.Severity.Information)
      Else
        Logger.Write($"{foundFiles.Length} files have been found in local content repository. Trying to identify the right file with the digest…",
                     Logger.Severity.Information)
        ' With several same-named files, the first whose digest matches wins, in the order
        ' GetFiles returns them.
        For Each foundFile As IO.FileInfo In foundFiles
          ' There are several files that match the filename. Parse them, see if we can guess which is the right one.
          Dim actualDigest As String = VelverenSecurity.GetDigest(foundFile.FullName)
          If actualDigest = expectedDigest Then
            ' OK, we've found the right one. Use it.
            Logger.Write($"{foundFile.FullName} has a matching digest.", Logger.Severity.Information)
            Return foundFile.FullName
          Else
            Logger.Write($"Digest of {foundFile.FullName} doesn't match the expected digest.",
                         Logger.Severity.Warning)
            Logger.Write($"Actual digest: [{actualDigest}], expected digest: [{expectedDigest}]", Logger.Severity.Debug)
          End If
        Next

        ' At this point, we have not been able to guess the right file.
        Logger.Write("Unable to guess which file is the right one (based on digest). Will download instead.",
                     Logger.Severity.Warning)
      End If
    Else
      Logger.Write("The local content folder has not been specified.", Logger.Severity.Warning)
    End If

    Return String.Empty
  End Function

  ''' <summary>
  ''' Column order matters: row(1) elsewhere relies on Product being the second column.
  ''' </summary>
  Private Sub InitializeDataTable()
    _sdpTable.Columns.Clear()
    _sdpTable.Columns.Add("Vendor", GetType(String))
    _sdpTable.Columns.Add("Product", GetType(String))
    _sdpTable.Columns.Add("Title", GetType(String))
    _sdpTable.Columns.Add("Id", GetType(String))
    _sdpTable.Columns.Add("Filename", GetType(String))
    _sdpTable.Columns.Add("FileSize", GetType(String))
    _sdpTable.Columns.Add("CommandLine", GetType(String))
    _sdpTable.Columns.Add("DownloadUrl", GetType(String))
    _sdpTable.Columns.Add("MoreInfoUrl", GetType(String))
    _sdpTable.Columns.Add("Digest", GetType(String))
    ' Holds the package object itself, so that double-click can pass it to the rules dialog.
    _sdpTable.Columns.Add("SdpObj", GetType(SoftwareDistributionPackage))
  End Sub

  Private Sub ShowError(ex As Exception)
    MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Logger.Write(ex.Message, Logger.Severity.Errors)
  End Sub

  ''' <summary>
  ''' Rebuilt on every header right-click so each check mark reflects current column visibility.
  ''' </summary>
  Private Sub BuildContextMenu()
    Try
      CtxMnuPackages.Items.Clear()

      CtxMnuPackages.Items.Add(New ToolStripMenuItem With {
                               .Text = "Default View",
                               .Checked = False,
                               .Tag = DEFAULT_VIEW})

      CtxMnuPackages.Items.Add(New ToolStripSeparator())

      For Each column As DataGridViewColumn In DgvSdp.Columns
        ' String.Compare with ignoreCase True returns 0 only for "SdpObj", and any non-zero result
        ' converts to True, so every column except SdpObj gets an item.
        If String.Compare(column.Name, "SdpObj", True) Then
          ' The column name goes in Tag because ProcessContextMenuRequest uses it to index
          ' DgvSdp.Columns.
          CtxMnuPackages.Items.Add(New ToolStripMenuItem With {
                                   .Text = column.HeaderText,
                                   .Checked = column.Visible,
                                   .Tag = column.Name})
        End If
      Next
    Catch ex As Exception
      Logger.WriteException("while building context menu", ex, Logger.Severity.Errors, "", False)
    End Try
  End Sub

  Private Sub BuildCopyContext(headerName As String, ByVal rowIndex As Integer, ByVal ColumnIndex As Integer)
    Try
      CtxMnuCopy.Items.Clear()
      CtxMnuCopy.Items.Add(New ToolStripMenuItem With {
                           .Text = $"Copy '{headerName}' to clipboard",
                           .Tag = "CopyCell"})
      CtxMnuCopy.Items.Add(New ToolStripMenuItem With {
                           .Text = "Copy row to clipboard",
                           .Tag = "CopyRow"})
      ' The grid coordinates are kept on the menu for CtxMnu_ItemClicked; for a negative index the
      ' Tag keeps its previous value.
      If rowIndex >= 0 AndAlso ColumnIndex >= 0 Then
        CtxMnuCopy.Tag = Tuple.Create(rowIndex, ColumnIndex)
      End If
    Catch ex As Exception
      Logger.WriteException("while building context menu", ex, Logger.Severity.Errors, "", False)
    End Try
  End Sub

  ''' <summary>
  ''' Toggles the visibility of the column named by the item's Tag, or restores the default layout;
  ''' any exception, such as from an item with no Tag, is swallowed.
  ''' </summary>
  Private Sub ProcessContextMenuRequest(clickedItem As ToolStripItem)
    Try
      CtxMnuPackages.Hide()
      Dim data As String = clickedItem.Tag.ToString()

      If data = DEFAULT_VIEW Then
        ' Default view has been selected.
        ResetViewToDefault()
      Else
        ' Some other view from the list has been selected.
        Dim visibleColumnsCount As Integer = 0

        For Each column As DataGridViewColumn In DgvSdp.Columns
          If column.Visible Then visibleColumnsCount += 1
        Next

        ' The logic below prevents hiding the last visible column.
        If visibleColumnsCount > 1 OrElse Not DgvSdp.Columns(data).Visible Then
          DgvSdp.Columns(data).Visible = Not DgvSdp.Columns(data).Visible
        End If
      End If
    Catch
    End Try
  End Sub

  ''' <summary>
  ''' Hides Product, Id and MoreInfoUrl and shows the others; SdpObj visibility is left as it is.
  ''' </summary>
  Private Sub ResetViewToDefault()
    DgvSdp.Columns("Vendor").Visible = True
    DgvSdp.Columns("Product").Visible = False
    DgvSdp.Columns("Title").Visible = True
    DgvSdp.Columns("Id").Visible = False
    DgvSdp.Columns("Filename").Visible = True
    DgvSdp.Columns("FileSize").Visible = True
    DgvSdp.Columns("CommandLine").Visible = True
    DgvSdp.Columns("DownloadUrl").Visible = True
    DgvSdp.Columns("MoreInfoUrl").Visible = False
    DgvSdp.Columns("Digest").Visible = True
  End Sub

  ''' <summary>
  ''' Exports every column except SdpObj, hidden ones included, and only the rows the grid currently
  ''' shows, so the active filter and sort apply.
  ''' </summary>
  Private Sub ExportToCsv()
    Try
      Dim dlg As New SaveFileDialog()
      dlg.Filter = "CSV files|*.csv|All files|*.*"
      If dlg.ShowDialog() = DialogResult.OK Then
        ' 1. Get column titles
        Dim columnTitles As New List(Of String)
        For Each column As DataGridViewColumn In DgvSdp.Columns
          If String.Compare(column.Name, "SdpObj", True) Then columnTitles.Add(column.HeaderText)
        Next

        ' 2. Formatting data
        Dim data As New List(Of List(Of String))
        For Each row As DataGridViewRow In DgvSdp.Rows
          Dim rowData As New List(Of String)
          For Each cell As DataGridViewCell In row.Cells
            ' SdpObj is skipped by index so each data row lines up with the header titles.
            If cell.ColumnIndex <> DgvSdp.Columns("SdpObj").Index Then rowData.Add(cell.Value.ToString())
          Next
          data.Add(rowData)
        Next

        ' 3. Exporting to .csv
        CsvFactory.SaveCsvData(dlg.FileName, columnTitles, data)
      End If
    Catch ex As Exception
      ShowError(ex)
    End Try
  End Sub

  ''' <summary>
  ''' Makes a value literal inside a DataColumn LIKE expression: wildcards and brackets are wrapped
  ''' in brackets, and quotes are doubled for the single-quoted literal, so "O'Neil [x]" becomes
  ''' "O''Neil [[]x[]]".
  ''' </summary>
  Private Shared Function EscapeFilterValue(ByVal value As String) As String
    Dim sb As New StringBuilder()
    For Each character As Char In value
      Select Case character
        Case "*"c, "%"c, "["c, "]"c
          sb.Append("[").Append(character).Append("]")
        Case "'"c
          sb.Append("''")
        Case Else
          sb.Append(character)
      End Select
    Next
    Return sb.ToString()
  End Function

  Private Sub FilterResults()
    Try
      ' The filter is applied only when both combo boxes have a selection; index 0 in each is the
      ' "All" entry.
      If CmbBxVendors.SelectedIndex <> -1 AndAlso CmbBxProducts.SelectedIndex <> -1 Then
        Dim vendorFilter As String = GetVendorNameFilter()
        Dim productFilter As String = If(CmbBxProducts.SelectedIndex = 0,
                                         "%",
                                         EscapeFilterValue(CmbBxProducts.SelectedItem.ToString()))
        Dim titleFilter As String = If(String.IsNullOrEmpty(TxtBxFilterTitle.Text),
                                       "%",
                                       $"%{EscapeFilterValue(TxtBxFilterTitle.Text)}%")

        ' For example, all vendors, product "Foo" and title text "7" give "Vendor LIKE '%' AND
        ' Product LIKE 'Foo' AND Title LIKE '%7%'".
        Dim filter As String = $"Vendor LIKE '{vendorFilter}' AND Product LIKE '{productFilter}' AND Title LIKE '{titleFilter}'"

        Logger.Write($"{Debug_FilterIs} {filter}", Logger.Severity.Debug)
        BindingSource1.Filter = filter

      End If
    Catch ex As Exception
      ShowError(ex)
      ' A filter that fails is dropped so the grid shows all rows again.
      BindingSource1.RemoveFilter()
    End Try
  End Sub

  Private Function GetVendorNameFilter() As String
    If CmbBxVendors.SelectedIndex <> 0 Then
      Return EscapeFilterValue(CmbBxVendors.SelectedItem.ToString())
    End If
    Return "%"
  End Function

  ''' <summary>
  ''' Fills the table once from PackageList; a package that throws while its row is built is logged
  ''' and skipped, because Rows.Add is its last step.
  ''' </summary>
  Private Sub FrmSdpDetailsViewer_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    If PackageList IsNot Nothing Then
      _sdpTable.Clear()
      Dim vendors As New List(Of String)
      Dim products As New List(Of String)

      For Each sdp As SoftwareDistributionPackage In PackageList
        Try
          Dim newRow As DataRow = _sdpTable.NewRow
          newRow("Vendor") = sdp.VendorName
          ' Vendors and products are collected without duplicates, in the order they are first
          ' seen.
          If Not vendors.Contains(sdp.VendorName) Then vendors.Add(sdp.VendorName)
          ' Only the first product name of each package is shown and offered in the product
          ' filter.
          newRow("Product") = sdp.ProductNames(0)
          If Not products.Contains(sdp.ProductNames(0)) Then products.Add(sdp.ProductNames(0))
          ' The prefix is matched case-insensitively, so "BaseInstallOnlyNotForUpdating_Foo 1.0"
          ' is shown as "Foo 1.0".
          If sdp.Title.ToLower().StartsWith(_prependString) Then
            newRow("Title") = sdp.Title.Substring(_prependString.Length)
          Else
            newRow("Title") = sdp.Title
          End If

          newRow("Id") = sdp.PackageId
          newRow("Filename") = sdp.InstallableItems(0).OriginalSourceFile.FileName
          newRow("FileSize") = FileSystem.GetFormattedFileSize(sdp.InstallableItems(0).OriginalSourceFile.Size)
          newRow("CommandLine") = GetCommandLine(sdp)
          newRow("DownloadUrl") = sdp.InstallableItems(0).OriginalSourceFile.OriginUri.OriginalString
          ' Without a usable URL the cell stays DBNull, whose ToString gives an empty string, so
          ' the click handler ignores it.
          If sdp.AdditionalInformationUrls IsNot Nothing AndAlso
             sdp.AdditionalInformationUrls.Count > 0 AndAlso
             sdp.AdditionalInformationUrls(0) IsNot Nothing Then newRow("MoreInfoUrl") = sdp.AdditionalInformationUrls(0)
          newRow("Digest") = sdp.InstallableItems(0).OriginalSourceFile.Digest
          newRow("SdpObj") = sdp
          _sdpTable.Rows.Add(newRow)
        Catch ex As Exception
          Logger.WriteException("while displaying an SDP package", ex, Logger.Severity.Errors, "", False)
        End Try
      Next sdp

      CmbBxVendors.Items.Clear()
      CmbBxVendors.Items.Add("All Vendors")
      CmbBxVendors.Items.AddRange(vendors.ToArray)
      CmbBxVendors.Enabled = False
      ' Setting the index raises the vendor change handler, which filters the grid and fills the
      ' product list.
      CmbBxVendors.SelectedIndex = 0
      CmbBxVendors.Enabled = True

      CmbBxProducts.Items.Clear()
      CmbBxProducts.Items.Add("All Products")
      CmbBxProducts.Items.AddRange(products.ToArray)
      ' The product list is then rebuilt from every package, not only one vendor's, and set to
      ' "All Products".
      CmbBxProducts.SelectedIndex = 0
      CmbBxProducts.Enabled = True
    End If
  End Sub

  Private Sub DgvSdp_CellMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvSdp.CellMouseClick
    Try
      If e.Button = MouseButtons.Right Then
        Dim currentRow As Integer = e.RowIndex

        ' Row index -1 is the column header, which gets the column-visibility menu; data cells get
        ' the copy menu instead.
        If currentRow = -1 Then
          'Header
          BuildContextMenu()
          CtxMnuPackages.Show(Cursor.Position)

        ElseIf currentRow >= 0 Then
          'Cell
          DgvSdp.ClearSelection()
          DgvSdp.Rows(e.RowIndex).Selected = True
          BuildCopyContext(DgvSdp.Columns(e.ColumnIndex).HeaderText, e.RowIndex, e.ColumnIndex)
          CtxMnuCopy.Show(Cursor.Position)
        End If
      End If
    Catch ex As Exception
      ShowError(ex)
    End Try
  End Sub

  Private Sub DgvSdp_CellContentClick(sender As Object, e As DataGridViewCellEventArgs) Handles DgvSdp.CellContentClick
    Try
      If e.RowIndex <> -1 Then

        If e.ColumnIndex = DgvSdp.Columns("DownloadUrl").Index Then
          Dim downloadLink As String = DgvSdp.Rows(e.RowIndex).Cells("DownloadUrl").Value.ToString()
          If Not String.IsNullOrEmpty(downloadLink) Then
            ' Links into the local repository share are not opened; the file is looked up under
            ' ContentFolder by name and digest instead.
            If downloadLink.ToLower().StartsWith("\\localhost\rallatixrepository") Then
              Dim digestValue As String = DgvSdp.Rows(e.RowIndex).Cells("Digest").Value.ToString()
              Dim packageFileName As String = DgvSdp.Rows(e.RowIndex).Cells("Filename").Value.ToString()
              If Not String.IsNullOrEmpty(digestValue) Then RetrieveLocalContentFile(ContentFolder, packageFileName, digestValue)
            Else
              Process.Start(downloadLink.ToString())
            End If

          End If

        ElseIf e.ColumnIndex = DgvSdp.Columns("Digest").Index Then
          ' The hex form of the digest builds the file-report page address on the public
          ' VirusTotal site.
          Dim digestValue As String = FormatDigest(DgvSdp.Rows(e.RowIndex).Cells("Digest").Value.ToString())
          If Not String.IsNullOrEmpty(digestValue) Then
            Dim target As String = $"https://www.virustotal.com/gui/file/{digestValue}/details"
            FrmSettings.StartNewProcess(target)
          End If

        ElseIf e.ColumnIndex = DgvSdp.Columns("MoreInfoUrl").Index Then
          Dim moreInfoLink As String = DgvSdp.Rows(e.RowIndex).Cells("MoreInfoUrl").Value.ToString()

          If Not String.IsNullOrEmpty(moreInfoLink) Then
            Process.Start(moreInfoLink.ToString())
          End If
        End If
      End If

    Catch ex As Exception
      ShowError(ex)
    End Try
  End Sub

  Private Sub DgvSdp_CellMouseDoubleClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvSdp.CellMouseDoubleClick
    Try
      ' The three link columns are excluded because single clicks on them are handled by
      ' CellContentClick.
      If e.RowIndex <> -1 AndAlso (e.Button = MouseButtons.Left) Then
        If e.ColumnIndex <> DgvSdp.Columns("DownloadUrl").Index AndAlso
           e.ColumnIndex <> DgvSdp.Columns("Digest").Index AndAlso
           e.ColumnIndex <> DgvSdp.Columns("MoreInfoUrl").Index Then

          ' The package stored in the row's SdpObj cell is passed to the applicability rules
          ' dialog, which opens modally.
          With DgvSdp.Rows(e.RowIndex).Cells("SdpObj")
            Dim update As SdpDto = .Value
            Dim frm As New FrmApplicabilityRulesDisplayer(update)
            .Value = update
            frm.ShowDialog()
          End With
        End If

      End If
    Catch ex As Exception
      ShowError(ex)
    End Try
  End Sub

  Private Sub DgvSdp_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvSdp.ColumnHeaderMouseClick
    Dim newColumn As DataGridViewColumn = DgvSdp.Columns(e.ColumnIndex)
    If newColumn Is DgvSdp.Columns("FileSize") Then
      ' Sorts all rows of the table with FileSizeComparer; the formatted size strings could not be
      ' sorted numerically as plain text.
      Dim sortedData = DataSet1.Tables(0).AsEnumerable().OrderBy(Function(r) r, New FileSizeComparer(FileSizeSortOrder))
      Dim sortedView = sortedData.AsDataView()
      BindingSource1.DataSource = sortedView

      ' The glyph shows the order just applied, and then the stored order is flipped for the next
      ' click.
      newColumn.HeaderCell.SortGlyphDirection = FileSizeSortOrder
      FileSizeSortOrder = If(FileSizeSortOrder = SortOrder.Ascending, SortOrder.Descending, SortOrder.Ascending)
    End If
  End Sub

  Private Sub CtxMnuUpdates_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles CtxMnuPackages.ItemClicked
    ProcessContextMenuRequest(e.ClickedItem)
  End Sub

  Private Sub BtnExport_Click(sender As Object, e As EventArgs) Handles BtnExport.Click
    ExportToCsv()
  End Sub

  Private Sub CmbBxVendors_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxVendors.SelectedIndexChanged
    FilterResults()

    Try
      ' Rows are sorted by product so the rebuilt list is alphabetical; column 1 is Product, and
      ' duplicates are skipped.
      Dim filteredList() As DataRow = _sdpTable.Select($"Vendor LIKE '{GetVendorNameFilter()}'", "Product ASC")
      Dim filter As New List(Of String)
      For Each row As DataRow In filteredList
        If Not filter.Contains(CStr(row(1))) Then filter.Add(CStr(row(1)))
      Next row
      CmbBxProducts.Enabled = False
      CmbBxProducts.Items.Clear()
      CmbBxProducts.Items.Add("All Products")
      CmbBxProducts.Items.AddRange(filter.ToArray())

      ' Selecting "All Products" raises the product change handler, which filters again with the
      ' new vendor and all products.
      CmbBxProducts.SelectedIndex = 0
    Catch ex As Exception
      ShowError(ex)
    End Try

    ' Runs after the Try block, so the combo box is enabled again even when rebuilding the list
    ' fails.
    CmbBxProducts.Enabled = True
  End Sub

  Private Sub CmbBxProducts_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxProducts.SelectedIndexChanged
    FilterResults()
  End Sub

  Private Sub TxtBxFilterTitle_TextChanged(sender As Object, e As EventArgs) Handles TxtBxFilterTitle.TextChanged
    FilterResults()
  End Sub

  ''' <summary>
  ''' Hover highlight: the whole row turns SteelBlue and the hovered cell LightSteelBlue, selected
  ''' or not, with black selected text.
  ''' </summary>
  Private Sub DgvSdp_CellMouseMove(sender As Object, e As DataGridViewCellMouseEventArgs) Handles DgvSdp.CellMouseMove
    If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
      Dim row As DataGridViewRow = DgvSdp.Rows(e.RowIndex)
      Dim cell As DataGridViewCell = row.Cells(e.ColumnIndex)

      row.DefaultCellStyle.BackColor = Color.SteelBlue
      cell.Style.SelectionBackColor = Color.LightSteelBlue
      cell.Style.SelectionForeColor = Color.Black
      cell.Style.BackColor = Color.LightSteelBlue
    End If

  End Sub

  Private Sub DgvSdp_CellMouseLeave(sender As Object, e As DataGridViewCellEventArgs) Handles DgvSdp.CellMouseLeave
    If e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
      Dim row As DataGridViewRow = DgvSdp.Rows(e.RowIndex)
      Dim cell As DataGridViewCell = row.Cells(e.ColumnIndex)
      Dim direction As Integer

      ' Picks a neighbouring cell whose colours the hovered cell can copy back: column 0 copies
      ' column 1, and any other column copies the one to its left.
      Select Case cell.ColumnIndex
        Case 0
          direction = 1
        Case 1 To row.Cells.Count
          direction = -1
      End Select

      ' Restores the alternating row colours: even row indexes are white and odd ones light gray,
      ' so row 3 goes back to LightGray.
      If e.RowIndex Mod 2 = 0 Then
        row.DefaultCellStyle.BackColor = Color.White
      Else
        row.DefaultCellStyle.BackColor = Color.LightGray
      End If

      cell.Style.BackColor = row.Cells(e.ColumnIndex + direction).Style.BackColor
      cell.Style.SelectionBackColor = row.Cells(e.ColumnIndex + direction).Style.BackColor
      cell.Style.SelectionForeColor = row.Cells(e.ColumnIndex + direction).Style.ForeColor
    End If
  End Sub

  Private Sub CtxMnu_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles CtxMnuCopy.ItemClicked
    Try
      Dim menuItem As String = e.ClickedItem.Tag
      ' The row and column come from the Tag set by BuildCopyContext for the right-clicked cell.
      Dim coordinates As Tuple(Of Integer, Integer) = CType(CType(sender, ContextMenuStrip).Tag, Tuple(Of Integer, Integer))
      Dim currentRow As DataGridViewRow = DgvSdp.Rows(coordinates.Item1)

      Select Case menuItem
        Case "CopyCell"
          Clipboard.SetText(currentRow.Cells(coordinates.Item2).Value.ToString())

        Case "CopyRow"
          Dim rowData As List(Of Tuple(Of String, String)) = New List(Of Tuple(Of String, String))
          For Each column As DataGridViewColumn In DgvSdp.Columns
            If String.Compare(column.Name, "SdpObj", True) Then
              ' Copies every column except SdpObj, including hidden ones.
              rowData.Add(New Tuple(Of String, String)(column.HeaderText, currentRow.Cells(column.Index).Value.ToString()))
            End If
          Next

          ' Compute the max string length for the titles.
          Dim maxStringLength As Integer = rowData.Max(Function(entry) entry.Item1.Length)
          Dim sb As New StringBuilder()
          For Each entry As Tuple(Of String, String) In rowData
            sb.AppendLine($"{entry.Item1.PadRight(maxStringLength)}: {entry.Item2}")
          Next

          Clipboard.SetText(sb.ToString())
      End Select
    Catch ex As Exception
      ' Errors here are shown in a plain message box and are not logged.
      MessageBox.Show(ex.Message)
    End Try
  End Sub
End Class
End Namespace
