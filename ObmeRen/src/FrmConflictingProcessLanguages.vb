' Runs a dialog in which the user moves languages between an "available" grid and a "selected"
' grid and picks one selected language as the default. The constructor works on a clone of the
' incoming collection and makes sure a default exists and is part of the selection. It then builds
' two DataTables inside DataSet1, bound through BindingSource1 and BindingSource2, and fills the
' default-language combobox. The add and remove buttons move rows between the two tables and
' rebuild the combobox each time. OK copies the selected table back into SelectedLanguages and
' marks the chosen default with IsDefault.
Imports System.ComponentModel
Imports System.Globalization
Imports WelbeTec
Imports TordeNia.Localization

Namespace ObmeRen
Public Class FrmConflictingProcessLanguages

    Private _availableLanguageTable As New DataTable
    Private _selectedLanguageTable As New DataTable

    ''' <summary>
    ''' Filled from the cloned input in the constructor, and rewritten from the selected table in
    ''' the order of its rows when OK is clicked.
    ''' </summary>
    Property SelectedLanguages As New LocalizedNotificationSettingsCollection

    Property SelectedDefaultLanguage As LocalizedNotificationSettings

    Public Sub New(languages As LocalizedNotificationSettingsCollection, defaultLanguage As LocalizedNotificationSettings)

        InitializeComponent()

        ' Clone selected languages to prevent changes till cancel
        Dim selectedLanguagesClone As LocalizedNotificationSettingsCollection = languages.Clone

        ' Ensure default language is set
        If defaultLanguage Is Nothing Then
            ' With no default supplied, neutral English is created and reset to its default texts.
            defaultLanguage = New LocalizedNotificationSettings(New CultureInfo("en"))

            ' Translate to default language
            Translator.ResetToDefault(defaultLanguage)
        End If

        ' Matching is by two-letter name, so a selected "de-AT" counts as present for a default of
        ' "de", and the default is then not added.
        If selectedLanguagesClone.Any(Function(l) l.Culture.TwoLetterISOLanguageName = defaultLanguage.Culture.TwoLetterISOLanguageName) = False Then
            selectedLanguagesClone.Add(defaultLanguage)
        End If

        ' Add cloned languages to selected languages list
        SelectedLanguages.AddRange(selectedLanguagesClone)
        SelectedDefaultLanguage = defaultLanguage

        ' SelectedLanguages must be filled before this call, because GetAvailableLanguages reads
        ' it to exclude already selected languages.
        LoadLanguages()

        ' This must follow LoadLanguages, because it reads the rows of _selectedLanguageTable.
        UpdateDefaultLanguage()

    End Sub

    Private Sub LoadLanguages()

        ' Available languages
        _availableLanguageTable = DataSet1.Tables.Add("availableLanguages")
        BindingSource1.DataMember = _availableLanguageTable.TableName

        _availableLanguageTable.Columns.Add("displayName", GetType(String))
        _availableLanguageTable.Columns.Add("cultureInfoObj", GetType(LocalizedNotificationSettings))

        For Each lang In GetAvailableLanguages()
            ' Any failure while building a row is swallowed, so that language simply does not
            ' appear in the grid.
            Try
                Dim newRow As DataRow
                newRow = _availableLanguageTable.NewRow()

                newRow("displayName") = lang.Culture.DisplayName
                newRow("cultureInfoObj") = lang
                _availableLanguageTable.Rows.Add(newRow)
            Catch : End Try
        Next

        ' Selected languages
        _selectedLanguageTable = DataSet1.Tables.Add("selectedLanguages")
        BindingSource2.DataMember = _selectedLanguageTable.TableName

        _selectedLanguageTable.Columns.Add("displayName", GetType(String))
        _selectedLanguageTable.Columns.Add("cultureInfoObj", GetType(LocalizedNotificationSettings))

        For Each lang In SelectedLanguages
            Try
                Dim newRow As DataRow
                newRow = _selectedLanguageTable.NewRow()

                newRow("displayName") = lang.Culture.DisplayName
                newRow("cultureInfoObj") = lang
                _selectedLanguageTable.Rows.Add(newRow)
            Catch : End Try
        Next

    End Sub

    ''' <summary>
    ''' Returns neutral cultures sorted by display name, leaving out any whose two-letter name
    ''' equals that of a selected language; with "de-AT" selected, neutral "de" is not offered.
    ''' </summary>
    Private Function GetAvailableLanguages() As IList(Of LocalizedNotificationSettings)

        Dim availableLanguages As New List(Of LocalizedNotificationSettings)

        ' A parent equal to the invariant culture picks out neutral cultures, and "iv" removes the
        ' invariant culture itself.
        Dim cultures = From ci In CultureInfo.GetCultures(CultureTypes.AllCultures)
                       Where ci.Parent Is CultureInfo.InvariantCulture AndAlso ci.TwoLetterISOLanguageName <> "iv"
                       Order By ci.DisplayName

        For Each culture In cultures

            Dim isSelected As Boolean = False

            For Each language As LocalizedNotificationSettings In SelectedLanguages
                If language.Culture.TwoLetterISOLanguageName = culture.TwoLetterISOLanguageName Then
                    isSelected = True
                    Exit For
                End If
            Next

            If isSelected = False Then
                Dim settings As New LocalizedNotificationSettings(culture)
                availableLanguages.Add(settings)
            End If

        Next

        Return availableLanguages

    End Function

    ''' <summary>
    ''' Rebuilds the combobox from the selected table and picks the entry that matches
    ''' SelectedDefaultLanguage.
    ''' </summary>
    Private Sub UpdateDefaultLanguage()
        CmbBxDefaultLanguage.Items.Clear()

        Dim defaultLanguage As LocalizedNotificationSettings = SelectedDefaultLanguage

        ' Add all selected languages to combobox
        For Each row As DataRow In _selectedLanguageTable.Rows

            Dim lang As LocalizedNotificationSettings = row("cultureInfoObj")

            ' IsDefault is cleared on every selected entry here; only BtnOk_Click sets it again,
            ' and only on the chosen default.
            lang.IsDefault = False
            CmbBxDefaultLanguage.Items.Add(lang)

            ' The default is found by full culture name, or else by the first language with the
            ' same two-letter name, so "de-AT" matches a default of "de".
            If lang.Culture.Name = defaultLanguage.Culture.Name OrElse (CmbBxDefaultLanguage.SelectedIndex = -1 AndAlso lang.Culture.TwoLetterISOLanguageName = defaultLanguage.Culture.TwoLetterISOLanguageName) Then
                ' A later exact name match still overrides an earlier two-letter match. For a
                ' default of "de" with rows "de-AT" then "de", "de-AT" is picked first and "de"
                ' replaces it. Setting SelectedItem also raises SelectedIndexChanged, which writes
                ' SelectedDefaultLanguage.
                CmbBxDefaultLanguage.SelectedItem = lang
            End If

        Next

        ' Enable ok if no language is selected or a default language is set
        BtnOk.Enabled = (DgvSelectedLanguages.Rows.Count = 0 OrElse CmbBxDefaultLanguage.SelectedIndex <> -1)

    End Sub

    Private Sub BtnRemoveFilter_Click(sender As Object, e As EventArgs) Handles BtnRemoveFilter.Click
        TxtBxFilter.Clear()
    End Sub

    Private Sub BtnAddLanguages_Click(sender As Object, e As EventArgs) Handles BtnAddLanguages.Click

        ' The grid's SelectedRows are copied first, because removing bound rows changes that
        ' collection while it is being enumerated.
        Dim selectedRows As New List(Of DataGridViewRow)

        For Each r As DataGridViewRow In DgvAvailableLanguages.SelectedRows
            selectedRows.Add(r)
        Next

        For Each row As DataGridViewRow In selectedRows

            Dim lang As LocalizedNotificationSettings = row.Cells("cultureInfoObj").Value

            ' Only languages the Translator supports get default texts; the others are moved with
            ' their settings unchanged.
            If Translator.IsLanguageSupported(lang.Culture) Then
                Translator.ResetToDefault(lang)
            End If

            ' Remove from available language list
            _availableLanguageTable.Rows.Remove(CType(row.DataBoundItem, DataRowView).Row)

            ' Add to selected language list
            Dim newRow As DataRow
            newRow = _selectedLanguageTable.NewRow()

            newRow("displayName") = lang.Culture.DisplayName
            newRow("cultureInfoObj") = lang
            _selectedLanguageTable.Rows.Add(newRow)

        Next

        ' Update default language
        UpdateDefaultLanguage()

    End Sub

    Private Sub BtnRemoveLanguages_Click(sender As Object, e As EventArgs) Handles BtnRemoveLanguages.Click

        Dim selectedRows As New List(Of DataGridViewRow)

        For Each r As DataGridViewRow In DgvSelectedLanguages.SelectedRows
            selectedRows.Add(r)
        Next

        For Each row As DataGridViewRow In selectedRows

            ' In this grid the bound column is named "SelectedCultureInfoObj", unlike
            ' "cultureInfoObj" in the available grid.
            Dim lang As LocalizedNotificationSettings = row.Cells("SelectedCultureInfoObj").Value

            ' Remove from selected language list
            _selectedLanguageTable.Rows.Remove(CType(row.DataBoundItem, DataRowView).Row)

            ' Add to available language list
            Dim newRow As DataRow
            newRow = _availableLanguageTable.NewRow()

            newRow("displayName") = lang.Culture.DisplayName
            newRow("cultureInfoObj") = lang
            ' Returned languages are appended at the end of the available table, not re-sorted by
            ' display name.
            _availableLanguageTable.Rows.Add(newRow)

        Next

        ' Update default language including combobox
        UpdateDefaultLanguage()

    End Sub

    ''' <summary>
    ''' The default comes from the combobox and may be Nothing when no language is selected, which
    ''' is the only case in which OK is enabled without a selection.
    ''' </summary>
    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click

        ' Get default language
        SelectedDefaultLanguage = CmbBxDefaultLanguage.SelectedItem

        If SelectedDefaultLanguage IsNot Nothing Then
            SelectedDefaultLanguage.IsDefault = True
        End If

        ' Convert datatable to list
        SelectedLanguages.Clear()

        For Each row As DataRow In _selectedLanguageTable.Rows
            SelectedLanguages.Add(row("cultureInfoObj"))
        Next

        DialogResult = DialogResult.OK

    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        ' SelectedLanguages is only rewritten on OK, so after cancel it still holds the cloned
        ' input plus any added default.
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub TxtBxFilter_TextChanged(sender As Object, e As EventArgs) Handles TxtBxFilter.TextChanged
        Try
            If Not String.IsNullOrEmpty(TxtBxFilter.Text) Then

                ' The filter applies only to the available list and matches the text anywhere in
                ' the display name.
                BindingSource1.Filter = $"displayName Like '%{EscapeFilterValue(TxtBxFilter.Text)}%'"
                BtnRemoveFilter.BackgroundImage = My.Resources.Remove
                BtnRemoveFilter.Enabled = True

            Else
                BindingSource1.RemoveFilter()

                BtnRemoveFilter.BackgroundImage = My.Resources.SearchIcon_64_64
                BtnRemoveFilter.Enabled = False
            End If
        Catch ex As Exception
            ' If building or applying the filter throws, the list falls back to showing
            ' everything, as with an empty filter text.
            BindingSource1.RemoveFilter()

            BtnRemoveFilter.BackgroundImage = My.Resources.SearchIcon_64_64
            BtnRemoveFilter.Enabled = False
        End Try
    End Sub

    ''' <summary>
    ''' Escapes text for a DataView LIKE expression: quotes are doubled and wildcard and bracket
    ''' characters are wrapped in brackets. For example, "it's [x]" becomes "it''s [[]x[]]".
    ''' </summary>
    Private Shared Function EscapeFilterValue(value As String) As String
        Dim escaped As New System.Text.StringBuilder
        For Each ch As Char In value
            Select Case ch
                Case "'"c
                    escaped.Append("''")
                Case "["c, "]"c, "*"c, "%"c
                    escaped.Append("[").Append(ch).Append("]")
                Case Else
                    escaped.Append(ch)
            End Select
        Next
        Return escaped.ToString()
    End Function

    Private Sub DgvAvailableLanguages_SelectionChanged(sender As Object, e As EventArgs) Handles DgvAvailableLanguages.SelectionChanged
        ' Adding is only possible while at least one available row is selected.
        BtnAddLanguages.Enabled = DgvAvailableLanguages.SelectedRows.Count > 0
    End Sub

    Private Sub DataGridView2_SelectionChanged(sender As Object, e As EventArgs) Handles DgvSelectedLanguages.SelectionChanged
        ' Removing is only possible while at least one selected row is selected.
        BtnRemoveLanguages.Enabled = DgvSelectedLanguages.SelectedRows.Count > 0
    End Sub

    Private Sub CmbBxDefaultLanguage_SelectedIndexChanged(sender As Object, e As EventArgs) Handles CmbBxDefaultLanguage.SelectedIndexChanged

        ' Clearing the items sets the index to -1 and raises this event; that case is ignored
        ' here, so the last default is kept for UpdateDefaultLanguage to match against.
        If CmbBxDefaultLanguage.SelectedIndex <> -1 Then
            SelectedDefaultLanguage = CmbBxDefaultLanguage.SelectedItem
        End If

        ' This is the same OK rule as in UpdateDefaultLanguage: an empty selection, or a chosen
        ' default.
        BtnOk.Enabled = (DgvSelectedLanguages.Rows.Count = 0 OrElse CmbBxDefaultLanguage.SelectedIndex <> -1)

    End Sub

End Class
End Namespace
