Imports Microsoft.UpdateServices.Administration
Imports ObmeRen
Imports PelbeFen

''' <summary>
''' ObmeRen's ConfigMgr retention override and the applicability rules of a WSUS package, driven as a user does.
''' </summary>
Public Class OptionDialogTests

    ''' <summary>
    ''' The dialog starts from the product's update mode and retention, and turning the override off takes the global
    ''' retention again: what was ticked under it is cleared.
    ''' </summary>
    <Fact>
    Public Sub RetentionSettingsReturnThePickedModeAndDropTheOverride()
        Using dialog As New FrmAppRetentionSettings(Enums.UpdateMode.Update, True, 4, True, False)
            dialog.Show()
            Assert.True(Find(Of RadioButton)(dialog, "RdBtnUpdateInPlace").Checked)
            Assert.Equal(4, dialog.RetentionRange)
            Assert.True(dialog.DeleteDeployments)

            Find(Of RadioButton)(dialog, "RdBtnCreateNew").Checked = True
            Find(Of CheckBox)(dialog, "ChkBxOverrideGlobalSettings").Checked = False
            Find(Of Button)(dialog, "BtnOk").PerformClick()

            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.Equal(Enums.UpdateMode.CreateNew, dialog.ApplicationUpdateMode)
            Assert.False(dialog.OverrideGlobalSettings)
            Assert.False(dialog.EnableAppRetention)
            Assert.False(dialog.DeleteDeployments)
        End Using
    End Sub

    ''' <summary>
    ''' An override with retention off is stored without a range or flags; the dialog still opens on it, with
    ''' retention off and nothing ticked under it.
    ''' </summary>
    <Fact>
    Public Sub RetentionSettingsOpenOnAnOverrideStoredWithoutRetentionValues()
        Using dialog As New FrmAppRetentionSettings(Enums.UpdateMode.Inherited, False, Nothing, Nothing, Nothing)
            dialog.Show()
            Assert.True(dialog.OverrideGlobalSettings)
            Assert.False(dialog.EnableAppRetention)
            Assert.False(dialog.DeleteDeployments)
        End Using
    End Sub

    ''' <summary>
    ''' The package details open a package's rules (the SDP itself): the title loses its base-install prefix, the
    ''' rule is indented by its nesting and the WSUS-generated MSI rule is named.
    ''' </summary>
    <Fact>
    Public Sub ApplicabilityRulesShowThePackagesFormattedRules()
        Dim sdp As New SoftwareDistributionPackage With {.Title = "BaseInstallOnlyNotForUpdating_Editor 7.1"}
        sdp.InstallableItems.Add(New CommandLineItem With {
            .IsInstalledApplicabilityRule = "<lar:And><bar:FileExists Path=""editor.exe"" /></lar:And>",
            .IsInstallableApplicabilityRule = "<msiar:MsiApplicationInstallable />"})

        Using dialog As New FrmApplicabilityRulesDisplayer(sdp)
            dialog.Show()
            Assert.Equal("Editor 7.1", Find(Of TextBox)(dialog, "TxtBxUpdateTitle").Text)
            Assert.Equal({"<lar:And>", "  <bar:FileExists Path=""editor.exe"" />", "</lar:And>"},
                         Find(Of TextBox)(dialog, "TxtBxIsInstalledRule").Lines)
            Assert.Equal("<WSUS Generated MSI Installable Rule/>", Find(Of TextBox)(dialog, "TxtBxIsInstallableRule").Text)
        End Using
    End Sub

    ''' <summary>
    ''' The additional-argument prompt opens with the current argument and its example; OK returns what was typed.
    ''' </summary>
    <Fact>
    Public Sub AdditionalArgumentDialogReturnsTheTypedArgument()
        Using dialog As New FrmAdditionalArg("/quiet")
            dialog.Show()
            Assert.Equal("/quiet", Find(Of TextBox)(dialog, "txtBxInput").Text)
            Assert.NotEmpty(Find(Of Label)(dialog, "lblExample").Text)

            Find(Of TextBox)(dialog, "txtBxInput").Text = "/norestart"
            Find(Of Button)(dialog, "btnOk").PerformClick()

            Assert.Equal(DialogResult.OK, dialog.DialogResult)
            Assert.Equal("/norestart", dialog.InputText)
        End Using
    End Sub

End Class
