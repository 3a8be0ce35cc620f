Namespace ObmeRen
Partial Class FrmSettings
    Inherits System.Windows.Forms.Form

    Friend WithEvents GrpBxUsageStatistics As GroupBox
    Friend WithEvents Label43 As Label
    Friend WithEvents Label41 As Label
    Friend WithEvents Label21 As Label
    Friend WithEvents Label20 As Label
    Friend WithEvents Label19 As Label
    Friend WithEvents LblAppCount As Label
    Friend WithEvents Label44 As Label
    Friend WithEvents LblNextSync As Label
    Friend WithEvents LblDeviceCount As Label
    Friend WithEvents LblPublishedCveCount As Label
    Friend WithEvents LblExpirationDate As Label
    Friend WithEvents LblPublishedUpdateCount As Label
    Friend WithEvents LblSubscriptionLevel As Label
    Friend WithEvents LblPublishedAppCount As Label
    Friend WithEvents LblTotalSyncs As Label
    Friend WithEvents LblLastSyncDate As Label
    Friend WithEvents Label46 As Label
    Friend WithEvents Label18 As Label
    Friend WithEvents NupLogMaxCount As NumericUpDown
    Friend WithEvents Label45 As Label
    Friend WithEvents btnScanConfigMgr As Button
    Friend WithEvents btnCollectLogs As Button
    Friend WithEvents NotificationWebhooksBindingSource As BindingSource
    Friend WithEvents CoreSettingsBindingSource As BindingSource
    Friend WithEvents pnlWebhookList As Panel
    Friend WithEvents wpfHostWebhookList As Integration.ElementHost
    Friend WithEvents wpfHostAlertsTab As Integration.ElementHost
    Friend WithEvents btnRefreshTreeviewsIntuneApps As Button
    Friend WithEvents btnRefreshTreeviewsConfigMgrApps As Button
    Friend WithEvents btnRefreshTreeviewsIntuneUpdates As Button
    Friend WithEvents TblPnlGeneral As TableLayoutPanel
    Friend WithEvents GrpBxCertMgmt As GroupBox
    Friend WithEvents link_WSUSCertificateMoreInfo As LinkLabel
    Friend WithEvents lblCertStatus As Label
    Friend WithEvents pctBxCertStatus As PictureBox
    Friend WithEvents PictureBox7 As PictureBox
    Friend WithEvents btnShowCert As Button
    Friend WithEvents btnCreateSelfSignedCert As Button
    Friend WithEvents btnImportCert As Button
    Friend WithEvents btnExportCert As Button
    Friend WithEvents tabCloud As TabPage
    Friend WithEvents toolTipRefreshApps As ToolTip
    Friend WithEvents progressBar_Sync As ProgressBar
    Friend WithEvents lblSyncProgress As Label
    Friend WithEvents CfgMgr_HideUnSelected As CheckBox
    Friend WithEvents Intune_HideUnSelected As CheckBox
    Friend WithEvents IntuneUpdates_HideUnSelected As CheckBox
    Friend WithEvents ExpandCollapseCB As CheckBox
    Friend WithEvents ExpandCollapseIntuneCB As CheckBox
    Friend WithEvents ExpandCollapseIntuneUpdatesCB As CheckBox
    Friend WithEvents ExpandCollapseUpdatesCB As CheckBox
    Friend WithEvents Updates_HideUnSelected As CheckBox
    Friend WithEvents toolTipFilterUnselected As ToolTip
    Friend WithEvents tabAdvanced As TabPage
    Friend WithEvents ElementHost1 As Integration.ElementHost
End Class
End Namespace
