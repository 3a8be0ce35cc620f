Namespace ObmeRen
Partial Class FrmSettings
    Inherits System.Windows.Forms.Form

    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Label33 As System.Windows.Forms.Label
    Friend WithEvents chkBxDisableUpdate As System.Windows.Forms.CheckBox
    Friend WithEvents TabSccm As System.Windows.Forms.TabPage
    Friend WithEvents chkBxCreateSccmApps As System.Windows.Forms.CheckBox
    Friend WithEvents trvBaseInstall As SoltaTo.TristateTreeview
    Friend WithEvents btnSearchInstallableApps As System.Windows.Forms.Button
    Friend WithEvents btnCopyUpdatableProductsToSccm As System.Windows.Forms.Button
    Friend WithEvents toolTipCopyUpdatableProducts As System.Windows.Forms.ToolTip
    Friend WithEvents btnShowBaseInstallOptions As System.Windows.Forms.Button
    Friend WithEvents chkBxInstallPreviewBuilds As System.Windows.Forms.CheckBox
    Friend WithEvents chkBxDisableEmailForManualSync As System.Windows.Forms.CheckBox
    Friend WithEvents NupLogMaxSize As System.Windows.Forms.NumericUpDown
    Friend WithEvents Label34 As System.Windows.Forms.Label
    Friend WithEvents GroupBoxWebhookNotifications As System.Windows.Forms.GroupBox
    Friend WithEvents TabIntuneApps As TabPage
    Friend WithEvents TrvIntuneApps As SoltaTo.TristateTreeview
    Friend WithEvents BtnSearchIntuneApps As Button
    Friend WithEvents BtnCopyUpdatableProductsToIntuneApps As Button
    Friend WithEvents ChkBxCreateIntuneApps As CheckBox
    Friend WithEvents BtnScanIntuneApps As Button
    Friend WithEvents link_MSTeamsMoreInfo As LinkLabel
    Friend WithEvents LnkLblSuspended As LinkLabel
    Friend WithEvents BtnRestartService As Button
    Friend WithEvents toolTipScanIntune As ToolTip
    Friend WithEvents TabIntuneUpdates As TabPage
    Friend WithEvents BtnScanIntuneUpdates As Button
    Friend WithEvents ChkBxCreateIntuneUpdates As CheckBox
    Friend WithEvents TrvIntuneUpdates As SoltaTo.TristateTreeview
    Friend WithEvents BtnSearchIntuneUpdates As Button
    Friend WithEvents BtnCopyIntuneAppProductsToIntuneUpdates As Button
    Friend WithEvents LblServiceState As Label
    Friend WithEvents LblServiceStatus As Label
    Friend WithEvents ChkBxEnableWsusUpdates As CheckBox
    Friend WithEvents LnkLblLimitedTrialMode As LinkLabel
    Friend WithEvents BtnCveImport As Button
    Friend WithEvents toolTipImportCVEs As ToolTip
    Friend WithEvents toolTipLogRetentionDays As ToolTip
    Friend WithEvents BtnIntuneAppManager As Button
    Friend WithEvents BtnIntuneUpdateManager As Button
    Friend WithEvents BtnShowWsusOptions As Button
End Class
End Namespace
