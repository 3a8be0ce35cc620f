' Provides a settings dialog for the logo, organization name and localized notification strings,
' either globally or as overrides for one tenant. The constructors call InitializeUI, which picks
' tenant or global values, loads the language list into CmbBxLanguages and the intent names into
' CmbBxIntent, and then calls ValidateUserInputs. Each string text box writes its text back into
' the string set of the selected language and intent, so the language objects held by the combo
' box carry all edits. OK saves those objects to an XML file named after the tenant id or to
' GlobalSettings.xml, and writes the override flags onto Tenant. The preview link saves the same
' file, copies it to a test file and launches the notification executable in test mode.
Imports System.ComponentModel
Imports System.IO
Imports TallaLin.Implementations
Imports TallaLin.Interfaces
Imports PelbeFen
Imports CylaTra
Imports VellaRix
Imports TordeNia.Intune
Imports TordeNia.Localization
Imports WelbeTec
Imports My.Resources
Imports BeldaVia
Imports System.Drawing
Imports System.Reflection
Imports System.Globalization

Namespace ObmeRen
Public Class FrmConflictingProcessGlobalSettings
	''' <summary>
	''' ValidateUserInputs paints blank string boxes with this color while any language is not
	''' properly configured, and restores _defaultColor otherwise.
	''' </summary>
	Private _highlightColor As Color = Color.LightYellow
	Private _defaultColor As Color = SystemColors.Window

	''' <summary>
	''' Read only by the banner link handler, which takes its "Path" value as the base of the
	''' Branding folder.
	''' </summary>
	Private ReadOnly _registryProvider As IRegistry = New VelverenRegistry()

	''' <summary>
	''' Passes Nothing as the tenant, so InitializeUI hides the override column and Tenant stays
	''' Nothing. Saves then target GlobalSettings.xml and SaveTenantOptions is skipped.
	''' </summary>
	Public Sub New(ByVal companyLogoPath As String, ByVal organizationName As String, ByVal selectedLanguages As LocalizedNotificationSettingsCollection, ByVal deferPolicy As Enums.DeferPolicy, ByVal deferCount As Integer, ByVal deferUntil As Integer, ByVal deferPolicyDefaultAction As Enums.DeferPolicyDefaultAction)
		InitializeComponent()
		InitializeUI(companyLogoPath, organizationName, selectedLanguages, deferPolicy, deferCount, deferUntil, deferPolicyDefaultAction, Nothing)
	End Sub

	''' <summary>
	''' Tenant is set before InitializeUI runs, because the check boxes set there raise handlers
	''' that call ValidateUserInputs. A Nothing tenant behaves like the other constructor.
	''' </summary>
	Public Sub New(ByVal companyLogoPath As String, ByVal organizationName As String, ByVal selectedLanguages As LocalizedNotificationSettingsCollection, ByVal deferPolicy As Enums.DeferPolicy, ByVal deferCount As Integer, ByVal deferUntil As Integer, ByVal deferPolicyDefaultAction As Enums.DeferPolicyDefaultAction, ByVal tenant As Tenant)
		InitializeComponent()
		' Later saves and file names use what Clone returns, while InitializeUI below reads the
		' argument itself.
		Me.Tenant = tenant?.Clone()
		InitializeUI(companyLogoPath, organizationName, selectedLanguages, deferPolicy, deferCount, deferUntil, deferPolicyDefaultAction, tenant)
	End Sub

	Public Property CompanyLogoPath As String = String.Empty
	''' <summary>
	''' Filled by BtnCopy_Click and read by BtnPaste_Click; while it is Nothing, ValidateUserInputs
	''' keeps Paste disabled.
	''' </summary>
	Private Property CopiedStringSet As LocalizedNotificationStrings
	Public Property DefaultLanguage As LocalizedNotificationSettings
	''' <summary>
	''' The four defer values are only stored here and passed on to the preview notification's
	''' arguments.
	''' </summary>
	Private Property DeferPolicy As Enums.DeferPolicy
	Private Property DeferCount As Integer
	Private Property DeferUntil As Integer
	Private Property DeferPolicyDefaultAction As Enums.DeferPolicyDefaultAction

	''' <summary>
	''' Backed directly by the text box, so setting it raises TextChanged and therefore
	''' ValidateUserInputs.
	''' </summary>
	Public Property OrganizationName As String
		Get
			Return TxtBxOrganizationName.Text
		End Get
		Set(ByVal value As String)
			TxtBxOrganizationName.Text = value
		End Set
	End Property

	''' <summary>
	''' Rebuilt from the combo box items by UpdateSelectedLanguages and SaveLocalizedStrings, so
	''' both hold the same language objects.
	''' </summary>
	Public Property SelectedLanguages As LocalizedNotificationSettingsCollection = New LocalizedNotificationSettingsCollection
	''' <summary>
	''' Set when one of the six string boxes gains focus; the organization name box never becomes
	''' the target of InsertToken.
	''' </summary>
	Public Property SelectedTextBox As TextBox
	Public Property Tenant As Tenant

	Private Sub InitializeUI(ByVal globalCompanyLogoPath As String, ByVal globalOrganizationName As String, ByVal globalLanguages As LocalizedNotificationSettingsCollection, ByVal deferPolicyValue As Enums.DeferPolicy, ByVal deferCountValue As Integer, ByVal deferUntilValue As Integer, ByVal deferPolicyDefaultActionValue As Enums.DeferPolicyDefaultAction, ByVal currentTenant As Tenant)
		' Items are enum names in declaration order. Every handler turns the selected item back
		' into a value with Enum.Parse, so the items must stay exact enum names.
		CmbBxIntent.Items.AddRange([Enum].GetNames(GetType(Enums.NotificationIntent)))
		CmbBxIntent.SelectedIndex = 0

		'Hide tenant override options.
		If currentTenant Is Nothing Then
			' With no tenant there is nothing to override: the check boxes are hidden, rows 0, 2
			' and 4 and column 0 are collapsed to zero, and the groups are enabled
			' unconditionally.
			ChkBxOverrideCompanyLogo.Visible = False
			ChkBxOverrideOrganizationName.Visible = False
			ChkBxOverrideLocalization.Visible = False
			TblPanelForm.RowStyles(4).Height = 0
			TblPanelForm.RowStyles(2).Height = 0
			TblPanelForm.RowStyles(0).Height = 0
			TblPanelForm.ColumnStyles(0).SizeType = SizeType.Absolute
			TblPanelForm.ColumnStyles(0).Width = 0
			GrpBxCompanyLogo.Enabled = True
			TxtBxOrganizationName.Enabled = True
			GrpBxLocalization.Enabled = True
			'' set fixed height of window (640)
			MinimumSize = New Size(MinimumSize.Width, 640)
			Height = 640
		Else
			' Setting Checked raises the CheckedChanged handlers, which enable the matching
			' groups. The organization name override is inferred from a non-blank tenant name
			' rather than from a stored flag.
			ChkBxOverrideCompanyLogo.Checked = currentTenant.OverrideCompanyLogoPath
			ChkBxOverrideOrganizationName.Checked = Not String.IsNullOrWhiteSpace(currentTenant.OrganizationName)
			ChkBxOverrideLocalization.Checked = currentTenant.OverrideEnduserNotificationLocalization
		End If

		' A True override flag takes the tenant path, or an empty string if that path is blank. A
		' False flag or a missing tenant (a Nothing condition counts as False) takes the global
		' path.
		CompanyLogoPath = If(currentTenant?.OverrideCompanyLogoPath,
			If(Not String.IsNullOrWhiteSpace(currentTenant?.CompanyLogoPath), currentTenant.CompanyLogoPath, String.Empty),
			globalCompanyLogoPath)

		' With an empty path nothing is loaded, so the picture box keeps whatever image it already
		' shows.
		If Not String.IsNullOrWhiteSpace(CompanyLogoPath) Then
			Try
				If File.Exists(CompanyLogoPath) Then
					' The image is copied into a new Bitmap. GDI+ needs the source stream for the
					' image's whole lifetime, and the copy lets both Using blocks close the file
					' without breaking the displayed logo.
					Using stream = New FileStream(CompanyLogoPath, FileMode.Open, FileAccess.Read)
						Using loadedImage = Image.FromStream(stream)
							PctBxCompanyLogo.Image = New Bitmap(loadedImage)
						End Using
					End Using
				End If
			Catch
				' Any read or decode error blanks the path, so the preview and the tenant save
				' treat the logo as unset.
				CompanyLogoPath = String.Empty
			End Try
		End If

		' A non-blank tenant name wins; otherwise the global name is shown.
		OrganizationName = If(Not String.IsNullOrWhiteSpace(currentTenant?.OrganizationName), currentTenant.OrganizationName, globalOrganizationName)

		' Overridden tenants load their own file; all others get a Clone of the global collection.
		' A missing or unreadable tenant file yields an empty collection (see
		' GetTenantNotificationLocalization).
		Dim selectedLanguagesLocal As LocalizedNotificationSettingsCollection = If(currentTenant?.OverrideEnduserNotificationLocalization, GetTenantNotificationLocalization(currentTenant.Id), globalLanguages.Clone())

		'Set default language.
		Dim defaultLanguageLocal As LocalizedNotificationSettings = selectedLanguagesLocal.FirstOrDefault(Function(l) l.IsDefault)
		' Takes the first language marked IsDefault, or Nothing if none is marked or the
		' collection is empty.
		DefaultLanguage = defaultLanguageLocal?.Clone()

		If DefaultLanguage Is Nothing Then
			' Fallback default: English with its default strings. It is not added to the
			' collection here; UpdateSelectedLanguages adds it to the combo box only if the list
			' is empty.
			DefaultLanguage = New LocalizedNotificationSettings(New CultureInfo("en"))
			Translator.ResetToDefault(DefaultLanguage)
			DefaultLanguage.IsDefault = True
		End If

		' Must run after DefaultLanguage is set, because UpdateSelectedLanguages uses it to choose
		' the initial selection. ValidateUserInputs then enables the controls and loads the
		' strings for that selection.
		UpdateSelectedLanguages(selectedLanguagesLocal)
		ValidateUserInputs()

		Me.DeferPolicy = deferPolicyValue
		Me.DeferCount = deferCountValue
		Me.DeferUntil = deferUntilValue
		Me.DeferPolicyDefaultAction = deferPolicyDefaultActionValue
	End Sub

	''' <summary>
	''' Reads the localized notification settings from xml file.
	''' </summary>
	''' <returns>Localized notification settings fetched from xml.</returns>
	Private Function GetTenantNotificationLocalization(ByVal tenantId As Guid) As LocalizedNotificationSettingsCollection
		' Builds the same path GetDestinationFilePath uses for a tenant, so the file written by OK
		' is the one read back here. On failure the error is logged and the empty collection below
		' is returned.
		Try
			Return New LocalizedNotificationSettingsCollection(Path.Combine(
				FileSystem.GetCurrentDirectory(),
				"Notification Localizations",
				$"{tenantId}.xml"))
		Catch ex As Exception
			Logger.WriteException($"An error occurred while reading a localized notification settings file for tenant ID {tenantId}", ex, Logger.Severity.Errors, "", False)
		End Try

		Return New LocalizedNotificationSettingsCollection()
	End Function

	''' <summary>
	''' Inserts at the caret and moves the caret to just after the token. For example, text "Hello"
	''' with the caret at 5 plus "%ProductName%" (13 chars) gives a caret at 18. Setting Text raises
	''' the box's TextChanged handler, which stores the new text in the string set.
	''' </summary>
	Private Sub InsertToken(ByVal token As String)
		Try
			If SelectedTextBox IsNot Nothing Then
				Dim pos = SelectedTextBox.SelectionStart
				SelectedTextBox.Text = SelectedTextBox.Text.Insert(pos, token)
				SelectedTextBox.SelectionStart = pos + token.Length
				SelectedTextBox.SelectionLength = 0
				SelectedTextBox.Select()
			Else
				' Reached when none of the string boxes has had focus yet since the form opened.
				MessageBox.Show("Please, select a textbox first.", "", MessageBoxButtons.OK, MessageBoxIcon.Warning)
			End If
		Catch ex As Exception
			MessageBox.Show(ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Closes every running notification process with this name so the preview starts fresh; any
	''' error is swallowed.
	''' </summary>
	Private Shared Sub KillUserNotification()
		Try
			Dim toasters As Process() = Process.GetProcessesByName("RallaTix-UINotification")
			For Each toaster In toasters
				toaster.Kill()
			Next
		Catch
		End Try
	End Sub

	''' <summary>
	''' The combo box items are the objects the text boxes edited, so they are copied into
	''' SelectedLanguages before saving. A save error is only shown, and OK still closes with
	''' DialogResult.OK.
	''' </summary>
	Private Sub SaveLocalizedStrings()
		SelectedLanguages.Clear()
		For Each item As LocalizedNotificationSettings In CmbBxLanguages.Items
			SelectedLanguages.Add(item)
		Next

		Try
			SelectedLanguages.Save(GetDestinationFilePath())
		Catch ex As Exception
			MessageBox.Show(Err_SavingLocalization & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub

	''' <summary>
	''' Copies the file SaveLocalizedStrings just wrote, so it must run after it. The test copy is
	''' overwritten each time and removed by DeleteTestLocalizationFile on OK or Cancel.
	''' </summary>
	Private Sub CopyLocalizedStringsForTest()
		Try
			Dim sourceFile As New FileInfo(GetDestinationFilePath())
			Dim sourceTest As String = Path.Combine(FileSystem.GetCurrentDirectory(), "Test_NotificationLocalization.xml")
			sourceFile.CopyTo(sourceTest, True)
		Catch ex As Exception
			Logger.WriteException("copying localized strings for test", ex, Logger.Severity.Errors, "", False)
		End Try
	End Sub

	''' <summary>
	''' Tenant mode writes "&lt;tenant id&gt;.xml" and global mode writes "GlobalSettings.xml", both
	''' in the "Notification Localizations" folder under the current directory.
	''' </summary>
	Private Function GetDestinationFilePath() As String
		Dim filePath As String

		If Tenant IsNot Nothing Then
			filePath = Path.Combine(FileSystem.GetCurrentDirectory(), "Notification Localizations", $"{Tenant.Id}.xml")
		Else
			filePath = Path.Combine(FileSystem.GetCurrentDirectory(), "Notification Localizations", "GlobalSettings.xml")
		End If

		Return filePath
	End Function

	''' <summary>
	''' A missing file is not an error; delete failures are only logged.
	''' </summary>
	Private Sub DeleteTestLocalizationFile()
		Try
			Dim sourceTest As New FileInfo(Path.Combine(FileSystem.GetCurrentDirectory(), "Test_NotificationLocalization.xml"))
			If sourceTest.Exists Then
				sourceTest.Delete()
			End If
		Catch ex As Exception
			Logger.WriteException("deleting test notification localization file", ex, Logger.Severity.Errors, "", False)
		End Try
	End Sub

	''' <summary>
	''' Unchecked overrides store Nothing, so the next InitializeUI falls back to the global logo
	''' and name. A checked name override with blank text cannot reach here, because
	''' ValidateUserInputs disables OK in that case.
	''' </summary>
	Private Sub SaveTenantOptions()
		Tenant.CompanyLogoPath = If(ChkBxOverrideCompanyLogo.Checked, CompanyLogoPath, Nothing)
		Tenant.OrganizationName = If(ChkBxOverrideOrganizationName.Checked, TxtBxOrganizationName.Text, Nothing)
		Tenant.OverrideCompanyLogoPath = ChkBxOverrideCompanyLogo.Checked
		Tenant.OverrideEnduserNotificationLocalization = ChkBxOverrideLocalization.Checked
	End Sub

	''' <summary>
	''' Replaces both lists with the given languages. It then restores the previous selection if
	''' that item is still contained, otherwise selects the item equal to DefaultLanguage. If the
	''' list is empty, DefaultLanguage alone is added to the combo box, and SaveLocalizedStrings
	''' later saves it from there.
	''' </summary>
	Private Sub UpdateSelectedLanguages(ByVal languages As LocalizedNotificationSettingsCollection)
		' Captured before Items.Clear, because clearing also resets the selection.
		Dim selectedLanguage = CmbBxLanguages.SelectedItem

		SelectedLanguages.Clear()
		CmbBxLanguages.Items.Clear()
		For Each item In languages
			SelectedLanguages.Add(item)
			CmbBxLanguages.Items.Add(item)
		Next

		If selectedLanguage IsNot Nothing AndAlso CmbBxLanguages.Items.Contains(selectedLanguage) Then
			CmbBxLanguages.SelectedItem = selectedLanguage
		ElseIf DefaultLanguage IsNot Nothing Then
			If CmbBxLanguages.Items.Count > 0 Then
				For Each item As LocalizedNotificationSettings In CmbBxLanguages.Items
					' Uses the = operator of LocalizedNotificationSettings. If no item matches,
					' nothing is selected and ValidateUserInputs disables and clears the string
					' boxes.
					If item = DefaultLanguage Then CmbBxLanguages.SelectedItem = item : Exit For
				Next
			Else
				CmbBxLanguages.Items.Add(DefaultLanguage)
				CmbBxLanguages.SelectedItem = DefaultLanguage
			End If
		End If
	End Sub

	''' <summary>
	''' Loads the six boxes from the selected language's string set for the selected intent. Each
	''' assignment raises that box's TextChanged handler, which writes the same value back.
	''' </summary>
	Private Sub UpdateStrings()
		If Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)

			' Enum.Parse turns the displayed name back into the enum value, for example the item
			' "Update" into the member of that name.
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)
			Dim stringSet As LocalizedNotificationStrings = selectedLanguagesSetting.GetStringSet(selectedIntent)

			TxtBxHeader.Text = stringSet.Header
			TxtBxMainText.Text = stringSet.MainText
			TxtBxDeferralPolicyCount.Text = stringSet.DeferralPolicyCount
			TxtBxDeferralPolicyDate.Text = stringSet.DeferralPolicyDate
			TxtBxDefaultToDefer.Text = stringSet.DefaultActionDefer
			TxtBxDefaultToProceed.Text = stringSet.DefaultActionProceed
		End If
	End Sub

	''' <summary>
	''' Recomputes every enabled state and highlight from the current controls; almost every edit
	''' calls it. OK needs all languages configured and an organization name only when that override
	''' is checked. For example, with the override unchecked an empty name still allows OK.
	''' </summary>
	Private Sub ValidateUserInputs()
		Dim languagesProperlyConfigured As Boolean = True
		Dim isOrgNamePopulated As Boolean = Not ChkBxOverrideOrganizationName.Checked OrElse Not String.IsNullOrWhiteSpace(TxtBxOrganizationName.Text)
		Dim selectedLanguageAndIntentExist As Boolean = Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1

		' An empty list leaves languagesProperlyConfigured at True.
		If CmbBxLanguages.Items.Count > 0 Then
			For Each lang As LocalizedNotificationSettings In CmbBxLanguages.Items
				If Not lang.IsProperlyConfigured Then
					languagesProperlyConfigured = False
					Exit For
				End If
			Next
		End If

		' A selected language enables the string boxes and reloads them from its string set; no
		' selection clears and disables them.
		If Not (CmbBxLanguages.SelectedIndex = -1) Then
			CmbBxIntent.Enabled = True
			TxtBxHeader.Enabled = True
			TxtBxMainText.Enabled = True
			TxtBxDeferralPolicyCount.Enabled = True
			TxtBxDeferralPolicyDate.Enabled = True
			TxtBxDefaultToDefer.Enabled = True
			TxtBxDefaultToProceed.Enabled = True
			UpdateStrings()
		Else
			CmbBxIntent.Enabled = False
			TxtBxHeader.Clear()
			TxtBxHeader.Enabled = False
			TxtBxMainText.Clear()
			TxtBxMainText.Enabled = False
			TxtBxDeferralPolicyCount.Enabled = False
			TxtBxDeferralPolicyCount.Clear()
			TxtBxDeferralPolicyDate.Enabled = False
			TxtBxDeferralPolicyDate.Clear()
			TxtBxDefaultToDefer.Enabled = False
			TxtBxDefaultToDefer.Clear()
			TxtBxDefaultToProceed.Enabled = False
			TxtBxDefaultToProceed.Clear()
		End If

		' Equivalent to languagesProperlyConfigured AndAlso isOrgNamePopulated.
		BtnOk.Enabled = If(Not languagesProperlyConfigured, False, isOrgNamePopulated)
		BtnCopy.Enabled = selectedLanguageAndIntentExist
		BtnPaste.Enabled = selectedLanguageAndIntentExist AndAlso CopiedStringSet IsNot Nothing
		BtnResetToDefault.Enabled = selectedLanguageAndIntentExist

		' The highlighting can only check the one language and intent currently shown, while the
		' alert labels reflect all languages.
		If Not languagesProperlyConfigured Then
			lblLanguageAlert.Visible = True
			lbllntentAlert.Visible = True

			TxtBxHeader.BackColor = If(String.IsNullOrWhiteSpace(TxtBxHeader.Text), _highlightColor, _defaultColor)
			TxtBxMainText.BackColor = If(String.IsNullOrWhiteSpace(TxtBxMainText.Text), _highlightColor, _defaultColor)
			TxtBxDeferralPolicyCount.BackColor = If(String.IsNullOrWhiteSpace(TxtBxDeferralPolicyCount.Text), _highlightColor, _defaultColor)
			TxtBxDeferralPolicyDate.BackColor = If(String.IsNullOrWhiteSpace(TxtBxDeferralPolicyDate.Text), _highlightColor, _defaultColor)
			TxtBxDefaultToDefer.BackColor = If(String.IsNullOrWhiteSpace(TxtBxDefaultToDefer.Text), _highlightColor, _defaultColor)
			TxtBxDefaultToProceed.BackColor = If(String.IsNullOrWhiteSpace(TxtBxDefaultToProceed.Text), _highlightColor, _defaultColor)
			lblLocalizationAlert.Visible = True
		Else
			lblLanguageAlert.Visible = False
			lbllntentAlert.Visible = False

			TxtBxHeader.BackColor = _defaultColor
			TxtBxMainText.BackColor = _defaultColor
			TxtBxDeferralPolicyCount.BackColor = _defaultColor
			TxtBxDeferralPolicyDate.BackColor = _defaultColor
			TxtBxDefaultToDefer.BackColor = _defaultColor
			TxtBxDefaultToProceed.BackColor = _defaultColor
			lblLocalizationAlert.Visible = False
		End If

	End Sub

	''' <summary>
	''' Each override check box gates its group and revalidates, since the name override changes
	''' whether OK needs a name.
	''' </summary>
	Private Sub ChkBxOverrideCompanyLogo_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkBxOverrideCompanyLogo.CheckedChanged
		GrpBxCompanyLogo.Enabled = ChkBxOverrideCompanyLogo.Checked
		ValidateUserInputs()
	End Sub

	Private Sub ChkBxOverrideOrganizationName_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkBxOverrideOrganizationName.CheckedChanged
		TxtBxOrganizationName.Enabled = ChkBxOverrideOrganizationName.Checked
		ValidateUserInputs()
	End Sub

	Private Sub ChkBxOverrideLocalization_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkBxOverrideLocalization.CheckedChanged
		GrpBxLocalization.Enabled = ChkBxOverrideLocalization.Checked
		ValidateUserInputs()
	End Sub

	''' <summary>
	''' Validates the chosen file by loading it as an image, then copies it into "Branding" under
	''' the registry "Path". A tenant copy is renamed to the tenant id plus the original extension,
	''' for example "&lt;id&gt;.png"; a global copy keeps its name. CompanyLogoPath changes only
	''' after the copy succeeds.
	''' </summary>
	Private Sub LnkLblSetCustomerBanner_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblSetCustomerBanner.LinkClicked
		Try
			Dim fileDialog As New OpenFileDialog With {.Filter = "Image files|*.bmp;*.jpg;*.jpeg;*.png;*.gif"}

			' Preselects the current logo in the dialog when that file exists.
			If File.Exists(CompanyLogoPath) Then
				fileDialog.FileName = CompanyLogoPath
			End If

			If fileDialog.ShowDialog() = DialogResult.OK Then
				Try
					Dim branding As New FileInfo(fileDialog.FileName)
					' Image.FromFile throws for non-image files, which sends the flow to the inner
					' Catch and its invalid-image message.
					Dim bitmap As Image = Image.FromFile(branding.FullName)

					Logger.Write($"The provided file is a valid image file: {branding.FullName}", Logger.Severity.Debug)

					Dim destinationBranding As String = Path.Combine(_registryProvider.GetRegistryValue("Path"), "Branding")
					Dim destinationBrandingFilePath As String

					If Tenant Is Nothing Then
						FileSystem.CopyFile(branding, destinationBranding)
						destinationBrandingFilePath = Path.Combine(destinationBranding, branding.Name)
					Else
						Dim newBrandingName As String = Tenant.Id.ToString & branding.Extension
						FileSystem.CopyFile(branding, destinationBranding, newBrandingName)
						destinationBrandingFilePath = Path.Combine(destinationBranding, newBrandingName)
					End If

					Logger.Write($"Setting {CompanyLogoPath} to {branding.FullName}", Logger.Severity.Information)

					CompanyLogoPath = destinationBrandingFilePath
					PctBxCompanyLogo.Image = bitmap
				Catch ex As Exception
					Logger.Write($"Copying branding to branding directory failed: {ex}", Logger.Severity.Errors)
					MessageBox.Show("The provided file doesn't seem to be a valid image file.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
				End Try
			End If
		Catch ex As Exception
			Logger.Write($"Copying branding to branding directory failed: {ex}", Logger.Severity.Errors)
			MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub

	''' <summary>
	''' An empty path means the preview deletes its CompanyLogo copy and the tenant save stores an
	''' empty logo path.
	''' </summary>
	Private Sub LnkLblUseDefaultBanner_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblUseDefaultBanner.LinkClicked
		CompanyLogoPath = String.Empty
		PctBxCompanyLogo.Image = Default_Company_Logo
	End Sub

	''' <summary>
	''' Kills old previews, writes settings with placeholder application and process names, a
	''' 30-second timeout and the stored defer values, then stages the logo. It saves and copies the
	''' localization file before launching the executable. The destination XML is therefore written
	''' even if the dialog is later cancelled; Cancel only removes the test copy.
	''' </summary>
	Private Sub LnkLblShowMeUserNotification_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblShowMeUserNotification.LinkClicked
		Try
			KillUserNotification()
			Dim applicationLocation As String = Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location)
			Dim args As String() = {"/ApplicationName=*ApplicationName*"}
			UiNotificationHelper.WriteNotificationSettings(New Arguments(args) With {
														   .ApplicationName = "*ApplicationName*",
														   .OrganizationName = If(Not String.IsNullOrWhiteSpace(TxtBxOrganizationName.Text), TxtBxOrganizationName.Text, String.Empty),
														   .KillProcessList = New List(Of String) From {"*Test*"},
														   .UserNotificationTimeOut = 30,
														   .NotificationPolicy = Enums.NotificationPolicy.UserDecision,
														   .DeferPolicy = DeferPolicy,
														   .DeferCount = DeferCount,
														   .DeferUntil = DeferUntil,
														   .DeferPolicyDefaultAction = DeferPolicyDefaultAction
														   },
														   Enums.EngineMode.Notification,
														   Process.GetCurrentProcess.SessionId, False)

			Try
				If Not String.IsNullOrWhiteSpace(CompanyLogoPath) Then
					Dim branding As New FileInfo(CompanyLogoPath)
					Dim destinationBranding As String = Path.Combine(applicationLocation, "CompanyLogo")
					' The logo is copied to a file named "CompanyLogo" beside the running
					' assembly, replacing any earlier copy; with no logo that file is deleted
					' instead.
					branding.CopyTo(destinationBranding, True)
				Else
					Dim branding As New FileInfo(Path.Combine(applicationLocation, "CompanyLogo"))
					If branding.Exists Then
						branding.Delete()
					End If
				End If
			Catch ex As Exception
				MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
			End Try

			SaveLocalizedStrings()
			CopyLocalizedStringsForTest()
			Dim selectedLanguageSetting As LocalizedNotificationSettings
			' Falls back to a new English language object when no language is selected, so the
			' argument always has a two-letter code.
			selectedLanguageSetting = If(Not CmbBxLanguages.SelectedIndex = -1, DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings), New LocalizedNotificationSettings(New CultureInfo("en"), False))
			' Falls back to "Update" when either combo box has no selection; for example, German
			' with the Update intent gives the arguments "Test de Update".
			Dim selectedIntent = If(Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1, CmbBxIntent.SelectedItem.ToString(), "Update")
			Process.Start(New ProcessStartInfo(Path.Combine(applicationLocation, "RallaTix-UINotification.exe")) With {.Arguments = $"Test {selectedLanguageSetting.Culture.TwoLetterISOLanguageName} {selectedIntent}", .UseShellExecute = False})
		Catch ex As Exception
			MessageBox.Show(ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
		End Try
	End Sub




	Private Sub LnkLblOrganizationName_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblOrganizationName.LinkClicked
		' Each token link inserts a placeholder into the last focused string box through
		' InsertToken.
		InsertToken("%OrganizationName%")
	End Sub

	Private Sub LnkLblProductName_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblProductName.LinkClicked
		InsertToken("%ProductName%")
	End Sub

	Private Sub LnkLblDeferralCount_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblDeferralCount.LinkClicked
		InsertToken("%DeferralCount%")
	End Sub

	Private Sub LnkLblDeferralDate_LinkClicked(ByVal sender As Object, ByVal e As LinkLabelLinkClickedEventArgs) Handles LnkLblDeferralDate.LinkClicked
		InsertToken("%DeferralDate%")
	End Sub

	Private Sub BtnAddRemoveLanguage_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnAddRemoveLanguage.Click
		' The languages dialog receives the current list and default. On OK the new default is set
		' before UpdateSelectedLanguages, so the fallback selection uses it.
		Using frmLanguages As New FrmConflictingProcessLanguages(SelectedLanguages, DefaultLanguage)
			If frmLanguages.ShowDialog() = DialogResult.OK Then
				DefaultLanguage = frmLanguages.SelectedDefaultLanguage
				UpdateSelectedLanguages(frmLanguages.SelectedLanguages)
				ValidateUserInputs()
			End If
		End Using
	End Sub

	Private Sub BtnResetToDefault_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnResetToDefault.Click
		If Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			' The confirmation is skipped when the set is already empty, because OrElse stops
			' there.
			If selectedLanguagesSetting.IsEmpty(selectedIntent) OrElse
				MessageBox.Show($"Are you sure to want to reset the current set of strings to its default value for {selectedLanguagesSetting} and the {selectedIntent} intent?",
					"Reset to default?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

				' Resets the strings on the selected language object itself; the box assignments
				' below only refresh the display.
				Translator.ResetToDefault(selectedLanguagesSetting, selectedIntent)

				Dim stringSet As LocalizedNotificationStrings = selectedLanguagesSetting.GetStringSet(selectedIntent)

				TxtBxHeader.Text = stringSet.Header
				TxtBxMainText.Text = stringSet.MainText
				TxtBxDeferralPolicyCount.Text = stringSet.DeferralPolicyCount
				TxtBxDeferralPolicyDate.Text = stringSet.DeferralPolicyDate
				TxtBxDefaultToDefer.Text = stringSet.DefaultActionDefer
				TxtBxDefaultToProceed.Text = stringSet.DefaultActionProceed
			End If
		End If
	End Sub

	Private Sub BtnCopy_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCopy.Click
		If Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			' Keeps what Clone returns, then revalidates so the Paste button becomes enabled.
			CopiedStringSet = selectedLanguagesSetting.GetStringSet(selectedIntent).Clone()
			ValidateUserInputs()
		End If
	End Sub

	Private Sub BtnPaste_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnPaste.Click
		If Not CmbBxLanguages.SelectedIndex = -1 AndAlso Not CmbBxIntent.SelectedIndex = -1 AndAlso CopiedStringSet IsNot Nothing Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			If selectedLanguagesSetting.IsEmpty(selectedIntent) OrElse
				MessageBox.Show($"Are you sure to want to overwrite the current set of strings for {selectedLanguagesSetting} and the {selectedIntent} intent?",
					"Overwrite?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

				' Only the boxes are written here; their TextChanged handlers store each value in
				' the selected language's set for the current intent.
				TxtBxHeader.Text = CopiedStringSet.Header
				TxtBxMainText.Text = CopiedStringSet.MainText
				TxtBxDeferralPolicyCount.Text = CopiedStringSet.DeferralPolicyCount
				TxtBxDeferralPolicyDate.Text = CopiedStringSet.DeferralPolicyDate
				TxtBxDefaultToDefer.Text = CopiedStringSet.DefaultActionDefer
				TxtBxDefaultToProceed.Text = CopiedStringSet.DefaultActionProceed
			End If
		End If
	End Sub


	''' <summary>
	''' Strings are saved first, then tenant options when editing a tenant, and the test file is
	''' removed. Setting DialogResult closes the modal form.
	''' </summary>
	Private Sub BtnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnOk.Click
		SaveLocalizedStrings()
		If Tenant IsNot Nothing Then
			SaveTenantOptions()
		End If
		DeleteTestLocalizationFile()
		Me.DialogResult = DialogResult.OK
	End Sub

	Private Sub BtnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnCancel.Click
		DeleteTestLocalizationFile()
		Me.DialogResult = DialogResult.Cancel
	End Sub


	''' <summary>
	''' The organization name is not a string-set field, so the token links are disabled while it
	''' has focus.
	''' </summary>
	Private Sub TxtBxOrganizationName_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxOrganizationName.Enter
		LnkLblOrganizationName.Enabled = False
		LnkLblProductName.Enabled = False
		LnkLblDeferralCount.Enabled = False
		LnkLblDeferralDate.Enabled = False
	End Sub

	Private Sub TxtBxOrganizationName_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxOrganizationName.TextChanged
		ValidateUserInputs()
	End Sub

	''' <summary>
	''' Shared by all six string boxes: it records the box as the InsertToken target and re-enables
	''' the token links.
	''' </summary>
	Private Sub TxtBxHeader_Enter(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxHeader.Enter, TxtBxDeferralPolicyDate.Enter, TxtBxDeferralPolicyCount.Enter, TxtBxMainText.Enter, TxtBxDefaultToProceed.Enter, TxtBxDefaultToDefer.Enter
		SelectedTextBox = DirectCast(sender, TextBox)
		LnkLblOrganizationName.Enabled = True
		LnkLblProductName.Enabled = True
		LnkLblDeferralCount.Enabled = True
		LnkLblDeferralDate.Enabled = True
	End Sub

	''' <summary>
	''' Each string box handler writes its text into the matching property of the selected
	''' language's set for the current intent, then revalidates. SaveLocalizedStrings persists these
	''' edits later.
	''' </summary>
	Private Sub TxtBxHeader_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxHeader.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).Header = TxtBxHeader.Text
		End If
		ValidateUserInputs()
	End Sub

	Private Sub TxtBxMainText_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxMainText.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).MainText = TxtBxMainText.Text
		End If
		ValidateUserInputs()
	End Sub

	Private Sub TxtBxDeferralPolicyCount_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxDeferralPolicyCount.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).DeferralPolicyCount = TxtBxDeferralPolicyCount.Text
		End If
		ValidateUserInputs()
	End Sub

	Private Sub TxtBxDeferralPolicyDate_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxDeferralPolicyDate.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).DeferralPolicyDate = TxtBxDeferralPolicyDate.Text
		End If
		ValidateUserInputs()
	End Sub

	Private Sub TxtBxDefaultToDefer_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxDefaultToDefer.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).DefaultActionDefer = TxtBxDefaultToDefer.Text
		End If
		ValidateUserInputs()
	End Sub

	Private Sub TxtBxDefaultToProceed_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles TxtBxDefaultToProceed.TextChanged
		If Not CmbBxLanguages.SelectedIndex = -1 Then
			Dim selectedLanguagesSetting = DirectCast(CmbBxLanguages.SelectedItem, LocalizedNotificationSettings)
			Dim selectedIntent = CType([Enum].Parse(GetType(Enums.NotificationIntent), CmbBxIntent.SelectedItem), Enums.NotificationIntent)

			selectedLanguagesSetting.GetStringSet(selectedIntent).DefaultActionProceed = TxtBxDefaultToProceed.Text
		End If
		ValidateUserInputs()
	End Sub

	''' <summary>
	''' A new selection loads its strings; losing the selection clears and disables the string
	''' boxes.
	''' </summary>
	Private Sub CmbBxLanguages_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CmbBxLanguages.SelectedIndexChanged
		If CmbBxLanguages.SelectedIndex <> -1 Then
			TxtBxHeader.Enabled = True
			TxtBxMainText.Enabled = True
			TxtBxDeferralPolicyCount.Enabled = True
			TxtBxDeferralPolicyDate.Enabled = True
			TxtBxDefaultToDefer.Enabled = True
			TxtBxDefaultToProceed.Enabled = True
			UpdateStrings()
			ValidateUserInputs()
		Else
			TxtBxHeader.Clear()
			TxtBxHeader.Enabled = False
			TxtBxMainText.Clear()
			TxtBxMainText.Enabled = False
			TxtBxDeferralPolicyCount.Enabled = False
			TxtBxDeferralPolicyCount.Clear()
			TxtBxDeferralPolicyDate.Enabled = False
			TxtBxDeferralPolicyDate.Clear()
			TxtBxDefaultToDefer.Enabled = False
			TxtBxDefaultToDefer.Clear()
			TxtBxDefaultToProceed.Enabled = False
			TxtBxDefaultToProceed.Clear()
		End If
	End Sub

	''' <summary>
	''' Reloads the boxes for the newly chosen intent of the same language.
	''' </summary>
	Private Sub CmbBxIntent_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CmbBxIntent.SelectedIndexChanged
		UpdateStrings()
	End Sub

End Class
End Namespace
