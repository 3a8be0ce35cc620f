' Shows a dialog for overriding one product's Intune publishing options, with the embedded
' IntuneAppOptions control bound to a clone of the caller's options. The caller's object is
' written only in the OK handler, so Cancel leaves it as it was. A PropertyChanged handler on the
' clone re-checks whether the clone differs from the global options and enables the Reset button
' accordingly. Reset copies the global values into the control's options. The product type decides
' which controls are hidden and which equality check counts as customized.
Imports TordeNia.Intune

Namespace ObmeRen
Public Class FrmIntuneAppOptions

    ''' <summary>
    ''' Working copy handed to the options control; its property changes drive the Reset button's
    ''' enabled state.
    ''' </summary>
    Private _datasourcePublishingSettings As PublishingOptions
    ''' <summary>
    ''' Baseline for IsCustomized and source of the values Reset restores; it is read but never
    ''' written in this form.
    ''' </summary>
    Private _globalOptions As PublishingOptions
    ''' <summary>
    ''' The caller's object, kept so the OK handler can write the accepted values back into it.
    ''' </summary>
    Private _originalPublishingSettings As PublishingOptions
    ''' <summary>
    ''' Chooses which controls InitializeUi hides and which comparison IsCustomized uses.
    ''' </summary>
    Private _productType As FrmSettings.SupportedProductTarget

    Public Sub New(productName As String, productType As FrmSettings.SupportedProductTarget, appOptions As PublishingOptions, globalOptions As PublishingOptions)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Text = $"Override options for {productName}"
        _productType = productType
        ' Cloning keeps edits off appOptions, so dismissing with Cancel needs no undo step.
        _datasourcePublishingSettings = appOptions.Clone
        _globalOptions = globalOptions
        _originalPublishingSettings = appOptions

        ' Attached before InitializeUi binds the clone, so every later property change
        ' re-evaluates IsCustomized; the event arguments are ignored.
        AddHandler _datasourcePublishingSettings.PropertyChanged, Sub() TestIsResettable()

        InitializeUi()

    End Sub
    ''' <summary>
    ''' True when the working copy differs from the global options under the comparison for the
    ''' current product type, AppSettingsEqual for apps and UpdateSettingsEqual for updates; any
    ''' other product type falls through to False, which leaves Reset disabled.
    ''' </summary>
    Public ReadOnly Property IsCustomized As Boolean
        Get

            Dim isCustom As Boolean = False

            Select Case _productType

                Case FrmSettings.SupportedProductTarget.IntuneApps
                    isCustom = Not _globalOptions.AppSettingsEqual(_datasourcePublishingSettings)

                Case FrmSettings.SupportedProductTarget.IntuneUpdates
                    isCustom = Not _globalOptions.UpdateSettingsEqual(_datasourcePublishingSettings)

            End Select

            Return isCustom

        End Get
    End Property
    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click

        DialogResult = DialogResult.Cancel

    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click

        ' Copies a fixed list of 14 properties, app and update ones alike, whatever the product
        ' type; a property added to PublishingOptions is carried back only if it is listed here
        ' and in the Reset handler.
        _originalPublishingSettings.AllowAvailableUninstall = IntuneAppOptions.PublishingOptions.AllowAvailableUninstall
        _originalPublishingSettings.CodeSigningCertificateStoreName = IntuneAppOptions.PublishingOptions.CodeSigningCertificateStoreName
        _originalPublishingSettings.CodeSigningCertificateThumbprint = IntuneAppOptions.PublishingOptions.CodeSigningCertificateThumbprint
        _originalPublishingSettings.CopyAssignments = IntuneAppOptions.PublishingOptions.CopyAssignments
        _originalPublishingSettings.CopyRequirements = IntuneAppOptions.PublishingOptions.CopyRequirements
        _originalPublishingSettings.DeleteApplications = IntuneAppOptions.PublishingOptions.DeleteApplications
        _originalPublishingSettings.DeleteAssignments = IntuneAppOptions.PublishingOptions.DeleteAssignments
        _originalPublishingSettings.DeleteUpdates = IntuneAppOptions.PublishingOptions.DeleteUpdates
        _originalPublishingSettings.SignDetectionScripts = IntuneAppOptions.PublishingOptions.SignDetectionScripts
        _originalPublishingSettings.UpdateAppDependencies = IntuneAppOptions.PublishingOptions.UpdateAppDependencies
        _originalPublishingSettings.UpdateEspAssociation = IntuneAppOptions.PublishingOptions.UpdateEspAssociation
        _originalPublishingSettings.UpdateRetentionRange = IntuneAppOptions.PublishingOptions.UpdateRetentionRange
        _originalPublishingSettings.ApplicationRetentionRange = IntuneAppOptions.PublishingOptions.ApplicationRetentionRange
        _originalPublishingSettings.MaxRunTime = IntuneAppOptions.PublishingOptions.MaxRunTime

        ' Setting DialogResult closes a modally shown form and signals that the original now holds
        ' the accepted values.
        DialogResult = DialogResult.OK

    End Sub

    Private Sub BtnReset_Click(sender As Object, e As EventArgs) Handles BtnReset.Click

        ' Copies the same 14 properties from the global options into the control's options; the
        ' dialog stays open and the original is untouched until OK.
        IntuneAppOptions.PublishingOptions.AllowAvailableUninstall = _globalOptions.AllowAvailableUninstall
        IntuneAppOptions.PublishingOptions.CodeSigningCertificateStoreName = _globalOptions.CodeSigningCertificateStoreName
        IntuneAppOptions.PublishingOptions.CodeSigningCertificateThumbprint = _globalOptions.CodeSigningCertificateThumbprint
        IntuneAppOptions.PublishingOptions.CopyAssignments = _globalOptions.CopyAssignments
        IntuneAppOptions.PublishingOptions.CopyRequirements = _globalOptions.CopyRequirements
        IntuneAppOptions.PublishingOptions.DeleteApplications = _globalOptions.DeleteApplications
        IntuneAppOptions.PublishingOptions.DeleteAssignments = _globalOptions.DeleteAssignments
        IntuneAppOptions.PublishingOptions.DeleteUpdates = _globalOptions.DeleteUpdates
        IntuneAppOptions.PublishingOptions.SignDetectionScripts = _globalOptions.SignDetectionScripts
        IntuneAppOptions.PublishingOptions.UpdateAppDependencies = _globalOptions.UpdateAppDependencies
        IntuneAppOptions.PublishingOptions.UpdateEspAssociation = _globalOptions.UpdateEspAssociation
        IntuneAppOptions.PublishingOptions.UpdateRetentionRange = _globalOptions.UpdateRetentionRange
        IntuneAppOptions.PublishingOptions.ApplicationRetentionRange = _globalOptions.ApplicationRetentionRange
        IntuneAppOptions.PublishingOptions.MaxRunTime = _globalOptions.MaxRunTime

    End Sub

    Private Sub InitializeUi()

        ' These four code-signing controls are hidden for every product type.
        IntuneAppOptions.ChkBxSignIntuneDetectionScript.Visible = False
        IntuneAppOptions.BtnBrowseCodeSigningCert.Visible = False
        IntuneAppOptions.LnkLblDisplayCertInfo.Visible = False
        IntuneAppOptions.LblSelectCert.Visible = False

        Select Case _productType
            Case FrmSettings.SupportedProductTarget.IntuneApps

                ' For apps, the controls for deleting and retaining earlier updates are hidden.
                IntuneAppOptions.ChkBxDeleteIntuneUpdates.Visible = False
                IntuneAppOptions.LblUpdateRetainUpTo.Visible = False
                IntuneAppOptions.NumRetainIntuneUpdates.Visible = False
                IntuneAppOptions.LblPreviousUpdates.Visible = False

            Case FrmSettings.SupportedProductTarget.IntuneUpdates

                ' For updates, the app-specific uninstall, status-page, deletion and retention
                ' controls are hidden.
                IntuneAppOptions.ChkBxAllowAvailableUninstall.Visible = False
                IntuneAppOptions.ChkBxCopyEnrollmentStatusPageAssignments.Visible = False
                IntuneAppOptions.ChkBxDeleteIntuneApps.Visible = False
                IntuneAppOptions.LblAppRetainUpTo.Visible = False
                IntuneAppOptions.NumRetainIntuneApps.Visible = False
                IntuneAppOptions.LblPreviousApps.Visible = False

        End Select

        ' Bound only after visibility is set for the product type.
        IntuneAppOptions.SetDatasource(_datasourcePublishingSettings)

        ' Sets the initial Reset state, so an override that already differs from the globals opens
        ' with Reset enabled.
        TestIsResettable()

    End Sub
    Private Sub TestIsResettable()
        BtnReset.Enabled = IsCustomized
    End Sub


End Class
End Namespace
