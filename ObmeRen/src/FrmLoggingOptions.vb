' A dialog for editing logging options: the constructor fills its checkboxes and text boxes from a
' CydeVex.RightClickOptions object, and the public properties read and write those controls
' directly so the chosen values can be read back. Each control change leads to ValidateData, which
' enables OK only when every active option that needs a folder has one. The _initializing flag
' keeps the verbose and prefix handlers from switching logging on while the constructor loads
' saved values.
Namespace ObmeRen
Public Class FrmLoggingOptions

#Region "Variables"

    ''' <summary>
    ''' Stays True until the end of the constructor, so loading saved verbose or prefix values does
    ''' not also tick EnableLogging.
    ''' </summary>
    Private _initializing As Object = True

#End Region

#Region "Properties"

    Public Property EnableLogging As Boolean
        Set(value As Boolean)
            chkBxEnableLogging.Checked = value
        End Set
        Get
            Return chkBxEnableLogging.Checked
        End Get
    End Property


    Public Property FailedInstallationsLogsFolder As String
        Set(value As String)
            TxtBxFailureCoyTo.Text = value
            ' An empty or Nothing value unticks the copy option, so clearing the folder also turns
            ' the feature off.
            ChkBxFailureCopyTo.Checked = Not String.IsNullOrEmpty(TxtBxFailureCoyTo.Text)
        End Set
        Get
            ' Returns empty while copying is unticked, even if the text box still holds a path.
            If ChkBxFailureCopyTo.Checked = False Then Return String.Empty
            Return TxtBxFailureCoyTo.Text
        End Get
    End Property

    Public Property VerboseLogging As Boolean
        Set(value As Boolean)
            chkBxkVerboseLogging.Checked = value
        End Set
        Get
            Return chkBxkVerboseLogging.Checked
        End Get
    End Property

    Public Property LoggingFolder As String
        Set(value As String)
            txtBxFolderPath.Text = value
        End Set
        Get
            Return txtBxFolderPath.Text
        End Get
    End Property

    Public Property PrefixInstallLog As Boolean
        Set(value As Boolean)
            chkBxPrefixInstallLog.Checked = value
        End Set
        Get
            Return chkBxPrefixInstallLog.Checked
        End Get
    End Property
    ''' <summary>
    ''' Set once in the constructor before SetDefaultLogPath runs, since it picks which default
    ''' folder is written.
    ''' </summary>
    Private Property UseProgramData As Boolean = False

#End Region

#Region "Methods"

    ''' <summary>
    ''' The failure text box needs both logging on and its own checkbox ticked, so it can stay
    ''' disabled while the other controls are enabled.
    ''' </summary>
    Private Sub ChangeUIState(isEnabled As Boolean)
        txtBxFolderPath.Enabled = isEnabled
        ChkBxFailureCopyTo.Enabled = isEnabled
        chkBxkVerboseLogging.Enabled = isEnabled
        chkBxPrefixInstallLog.Enabled = isEnabled
        lnkLblResetToDefault.Enabled = isEnabled

        TxtBxFailureCoyTo.Enabled = isEnabled AndAlso ChkBxFailureCopyTo.Checked

        ValidateData()
    End Sub
    Private Sub ValidateData()
        ' With logging on and an empty folder path, OK is disabled. With logging off, an empty
        ' path is accepted. The failure folder is required only while its checkbox is ticked.
        btnOk.Enabled = (Not String.IsNullOrEmpty(txtBxFolderPath.Text) OrElse Not chkBxEnableLogging.Checked) _
            AndAlso (Not String.IsNullOrEmpty(TxtBxFailureCoyTo.Text) OrElse Not ChkBxFailureCopyTo.Checked)
    End Sub
    Private Sub SetDefaultLogPath()
        If UseProgramData = True Then
            ' The environment variable is left unexpanded in the text box.
            txtBxFolderPath.Text = "%ProgramData%\RallaTixInstallLogs"
            Exit Sub
        End If

        txtBxFolderPath.Text = "C:\windows\ccm\logs\RallaTixInstallLogs"
    End Sub

#End Region

#Region "EventHandlers"

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.Cancel
    End Sub
    Private Sub btnOk_Click(sender As Object, e As EventArgs) Handles btnOk.Click
        Me.DialogResult = System.Windows.Forms.DialogResult.OK
    End Sub
    Private Sub lnkLblResetToDefault_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblResetToDefault.LinkClicked
        SetDefaultLogPath()
        ValidateData()
    End Sub
    Private Sub txtBxFolderPath_TextChanged(sender As Object, e As EventArgs) Handles txtBxFolderPath.TextChanged
        ValidateData()
    End Sub
    Private Sub chkBxEnableLogging_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxEnableLogging.CheckedChanged
        ValidateData()
        ChangeUIState(chkBxEnableLogging.Checked)
    End Sub
    Private Sub chkBxVerboseLogging_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxkVerboseLogging.CheckedChanged
        ' Ticking verbose after construction turns logging on. That runs
        ' chkBxEnableLogging_CheckedChanged, which enables the dependent controls.
        If chkBxkVerboseLogging.Checked AndAlso Not _initializing Then chkBxEnableLogging.Checked = True
    End Sub
    Private Sub chkBxPrefixInstallLog_CheckedChanged(sender As Object, e As EventArgs) Handles chkBxPrefixInstallLog.CheckedChanged
        If chkBxPrefixInstallLog.Checked AndAlso Not _initializing Then chkBxEnableLogging.Checked = True
    End Sub

    Private Sub ChkBxFailureCopyTo_CheckedChanged(sender As Object, e As EventArgs) Handles ChkBxFailureCopyTo.CheckedChanged
        ' Applies the same rule as ChangeUIState, so the two stay consistent whichever checkbox
        ' changes.
        TxtBxFailureCoyTo.Enabled = ChkBxFailureCopyTo.Checked AndAlso chkBxEnableLogging.Checked
        ValidateData()
    End Sub

    Private Sub TxtBxFailureCoyTo_TextChanged(sender As Object, e As EventArgs) Handles TxtBxFailureCoyTo.TextChanged
        ValidateData()
    End Sub

#End Region

#Region "CTOR"

    Sub New(rightClickOptions As CydeVex.RightClickOptions, useProgramData As Boolean)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        ' Set use program data
        Me.UseProgramData = useProgramData

        ' Set default logging path
        SetDefaultLogPath()

        ' Setting this fires its CheckedChanged handler, which sets the enabled states first. The
        ' remaining values load only when logging is on; otherwise they stay as the form created
        ' them.
        chkBxEnableLogging.Checked = rightClickOptions.IsLoggingEnabled
        If chkBxEnableLogging.Checked = True Then
            chkBxkVerboseLogging.Checked = rightClickOptions.VerboseLogging
            chkBxPrefixInstallLog.Checked = rightClickOptions.PrefixInstallLog

            ' An empty saved folder keeps the default path written by SetDefaultLogPath.
            If Not String.IsNullOrEmpty(rightClickOptions.LoggingFolder) Then txtBxFolderPath.Text = rightClickOptions.LoggingFolder

            If Not String.IsNullOrEmpty(rightClickOptions.FailedInstallLogFolder) Then
                ' Ticking the box before setting the text briefly fails validation. The
                ' TextChanged handler then validates again.
                ChkBxFailureCopyTo.Checked = True
                TxtBxFailureCoyTo.Text = rightClickOptions.FailedInstallLogFolder
            End If
        End If

        _initializing = False

    End Sub


#End Region

End Class
End Namespace
