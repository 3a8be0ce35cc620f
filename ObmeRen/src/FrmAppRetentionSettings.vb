' Shows a modal dialog that sets how an application is updated and whether older copies are kept.
' The constructor loads the caller's nullable values into radio buttons, checkboxes and a numeric
' box, where a null retention flag leaves the override box unchecked. The read-only properties
' later read the user's choices straight back from those controls. Two CheckedChanged handlers
' form a chain: the override box gates the enable-retention box, which in turn gates the retain
' count and the two deletion options.
Imports PelbeFen

Namespace ObmeRen
Public Class FrmAppRetentionSettings

    ''' <summary>
    ''' The override box is set before the boxes that depend on it, so its handler has already
    ''' updated their Enabled state. The retain count is clamped to 0–10 and is 0 when the retention
    ''' flag is null: a range of 15 loads as 10, and -2 loads as 0. Deployment deletion loads as
    ''' checked only when the retention flag has a value and deleteDeployments is True.
    ''' </summary>
    Public Sub New(appUpdateMode As Enums.UpdateMode, enableAppRetention As Boolean?, retentionRange As Integer?, deleteDeployments As Boolean?, deleteRetainedAppCategories As Boolean?)
        InitializeComponent()

        ' Exactly one radio button is set, so the ApplicationUpdateMode property can turn it back
        ' into a mode.
        Select Case appUpdateMode
            Case Enums.UpdateMode.CreateNew
                Me.RdBtnCreateNew.Checked = True

            Case Enums.UpdateMode.Update
                Me.RdBtnUpdateInPlace.Checked = True

            Case Else
                Me.RdBtnInherited.Checked = True

        End Select

        ' Checkbox to overrule global app retention setting
        Me.ChkBxOverrideGlobalSettings.Checked = enableAppRetention.HasValue
        ' Checkbox for enable/disable app retention
        Me.ChkBxEnableAppRetention.Checked = (enableAppRetention.HasValue AndAlso enableAppRetention.Value)
        ' Number of applications to retain (keep)
        Me.NupRetainCMApps.Value = If(enableAppRetention.HasValue, Math.Min(10, Math.Max(0, retentionRange.GetValueOrDefault())), 0)
        ' Remove administrative categories from retained applications
        Me.ChkBxClearAdminCategories.Checked = (deleteRetainedAppCategories.HasValue AndAlso deleteRetainedAppCategories.Value)
        ' Delete apps even if they have a deployment
        Me.ChkBxDeleteAppDeployments.Checked = (enableAppRetention.HasValue AndAlso deleteDeployments.GetValueOrDefault())
    End Sub

    Public ReadOnly Property ApplicationUpdateMode As Enums.UpdateMode
        Get
            If Me.RdBtnCreateNew.Checked Then Return Enums.UpdateMode.CreateNew
            If Me.RdBtnUpdateInPlace.Checked Then Return Enums.UpdateMode.Update
            ' Any other mode also maps here, so an unknown value passed in comes back as
            ' Inherited.
            Return Enums.UpdateMode.Inherited
        End Get
    End Property

    ''' <summary>
    ''' Stays false after construction exactly when the retention flag passed in was null, unless
    ''' the user changes it.
    ''' </summary>
    Public ReadOnly Property OverrideGlobalSettings As Boolean
        Get
            Return Me.ChkBxOverrideGlobalSettings.Checked
        End Get
    End Property

    Public ReadOnly Property EnableAppRetention As Boolean
        Get
            Return Me.ChkBxEnableAppRetention.Checked
        End Get
    End Property

    Public Property RemoveAdminCategoriesFromRetainedApps As Boolean
        Get
            Return Me.ChkBxClearAdminCategories.Checked
        End Get
        Set(value As Boolean)
            Me.ChkBxClearAdminCategories.Checked = value
        End Set
    End Property

    ''' <summary>
    ''' The control's Value is a Decimal, and CInt rounds any fraction. After construction the value
    ''' starts between 0 and 10.
    ''' </summary>
    Public ReadOnly Property RetentionRange As Integer
        Get
            Return CInt(Me.NupRetainCMApps.Value)
        End Get
    End Property

    Public ReadOnly Property DeleteDeployments As Boolean
        Get
            Return Me.ChkBxDeleteAppDeployments.Checked
        End Get
    End Property

    ''' <summary>
    ''' Some controls need the override box checked and also the enable box checked. The label needs
    ''' only the override box.
    ''' </summary>
    Private Sub ChkBxOverrideGlobalSettings_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxOverrideGlobalSettings.CheckedChanged

        Me.ChkBxEnableAppRetention.Enabled = Me.ChkBxOverrideGlobalSettings.Checked
        Me.NupRetainCMApps.Enabled = (Me.ChkBxOverrideGlobalSettings.Checked AndAlso Me.ChkBxEnableAppRetention.Checked)
        Me.LblRetainCMApps.Enabled = Me.ChkBxOverrideGlobalSettings.Checked
        Me.ChkBxClearAdminCategories.Enabled = (Me.ChkBxOverrideGlobalSettings.Checked AndAlso Me.ChkBxEnableAppRetention.Checked)
        Me.ChkBxDeleteAppDeployments.Enabled = (Me.ChkBxOverrideGlobalSettings.Checked AndAlso Me.ChkBxEnableAppRetention.Checked)

        If Not Me.ChkBxOverrideGlobalSettings.Checked Then
            ' In this branch the override box is unchecked, so all three boxes are set to False.
            ' Unchecking the enable box fires its own handler, which disables the count, the label
            ' and the deletion boxes.
            Me.ChkBxEnableAppRetention.Checked = Me.ChkBxOverrideGlobalSettings.Checked
            Me.ChkBxDeleteAppDeployments.Checked = Me.ChkBxOverrideGlobalSettings.Checked
            Me.ChkBxClearAdminCategories.Checked = Me.ChkBxOverrideGlobalSettings.Checked
        End If
    End Sub

    Private Sub ChkBxEnableAppRetention_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxEnableAppRetention.CheckedChanged

        Me.NupRetainCMApps.Enabled = Me.ChkBxEnableAppRetention.Checked
        Me.LblRetainCMApps.Enabled = Me.ChkBxEnableAppRetention.Checked
        Me.ChkBxClearAdminCategories.Enabled = Me.ChkBxEnableAppRetention.Checked
        Me.ChkBxDeleteAppDeployments.Enabled = Me.ChkBxEnableAppRetention.Checked

        ' Clearing the dependent boxes means that turning retention off never leaves category
        ' removal or deployment deletion reported as True.
        If Not Me.ChkBxEnableAppRetention.Checked Then
            Me.ChkBxClearAdminCategories.Checked = Me.ChkBxEnableAppRetention.Checked
            Me.ChkBxDeleteAppDeployments.Checked = Me.ChkBxEnableAppRetention.Checked
        End If
    End Sub

    Private Sub BtnOk_Click(sender As Object, e As EventArgs) Handles BtnOk.Click
        ' When the form is shown with ShowDialog, setting DialogResult closes it, and ShowDialog
        ' returns this value to the caller.
        Me.DialogResult = DialogResult.OK
    End Sub

    Private Sub BtnCancel_Click(sender As Object, e As EventArgs) Handles BtnCancel.Click
        Me.DialogResult = DialogResult.Cancel
    End Sub

End Class
End Namespace
