Namespace ObmeRen
Partial Class FrmSettings
    Inherits Global.System.Windows.Forms.Form

    Friend WithEvents Label1 As Label
    Friend WithEvents txtBxLicenseKey As TextBox
    Friend WithEvents tabSettings As TabControl
    Friend WithEvents tabCatalog As TabPage
    Friend WithEvents tabSchedule As TabPage
    Friend WithEvents btnCancel As Button
    Friend WithEvents btnOk As Button
    Friend WithEvents tabWsus As TabPage
    Friend WithEvents btnApply As Button
    Friend WithEvents chkBxUseTrialCatalog As CheckBox
    Friend WithEvents PictureBox1 As PictureBox
    Friend WithEvents tabAlerts As TabPage
    Friend WithEvents Label9 As Label
    Friend WithEvents PictureBox6 As PictureBox
    Friend WithEvents btnOpenLogFile As Button
    Friend WithEvents cmbBxLogLevel As ComboBox
    Friend WithEvents btnTestCatalogUrl As Button
    Friend WithEvents GrpBxLoggingOptions As GroupBox
    Friend WithEvents GrpBxLicenseInfo As GroupBox
    Friend WithEvents toolTipExpandAll As ToolTip
    Friend WithEvents btnSearchProducts As Button
    Friend WithEvents toolTipSearchProducts As ToolTip
    Friend WithEvents Label7 As Label
    Friend WithEvents lblLicenseStatus As Label
    Friend WithEvents pctBxLicenseStatus As PictureBox
    Friend WithEvents ctxMnuRules As ContextMenuStrip
    Friend WithEvents trvVendors As SoltaTo.TristateTreeview
    Friend WithEvents btnOpenWsyncmgrLog As Button
    Friend WithEvents btnScanSCCM As Button
    Friend WithEvents toolTipScanSCCM As ToolTip
    Friend WithEvents tabAbout As TabPage
    Friend WithEvents lnkLblReleaseNote As LinkLabel
    Friend WithEvents lblLatestVersion As Label
    Friend WithEvents lblCurrentlyInstalledVersion As Label
    Friend WithEvents lblLastCheckForNewVersion As Label
    Friend WithEvents GroupBox14 As GroupBox
    Friend WithEvents lnkLblRequestNewSoft As LinkLabel
    Friend WithEvents PictureBox15 As PictureBox
    Friend WithEvents Label31 As Label
    Friend WithEvents Label32 As Label
    Friend WithEvents GroupBox13 As GroupBox
    Friend WithEvents lnkLblSupportForum As LinkLabel
    Friend WithEvents PictureBox14 As PictureBox
    Friend WithEvents Label30 As Label
    Friend WithEvents Label29 As Label
    Friend WithEvents lnkLblTechnicalSupport As LinkLabel
    Friend WithEvents GroupBox12 As GroupBox
    Friend WithEvents lnkLblContactUs As LinkLabel
    Friend WithEvents Label28 As Label
    Friend WithEvents Label27 As Label
    Friend WithEvents PictureBox13 As PictureBox
    Friend WithEvents GroupBox11 As GroupBox
    Friend WithEvents PictureBox12 As PictureBox
    Friend WithEvents Label26 As Label
    Friend WithEvents btnUpgradeNow As Button
End Class
End Namespace
