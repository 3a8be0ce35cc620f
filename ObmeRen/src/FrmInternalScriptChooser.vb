' A modal dialog that shows a recommended and a required pre-script and post-script, each with a
' path, an argument and a description, all set through the constructor. The caller reads the
' user's choices back through four properties: whether each recommended script is accepted and
' whether a failing pre-script should abort. These properties read and write checkbox state
' directly, so they hold whatever the controls show when OK or Cancel closes the dialog. Link
' labels open a script's path through the shell.
Namespace ObmeRen
Public Class FrmInternalScriptChooser

    Public Sub New(ByVal recommendedPrescriptPath As String, ByVal recommendedPrescriptAbortOnFail As Boolean, ByVal recommendedPrescriptArgument As String, ByVal recommendedPrescriptDescription As String, ByVal isRecommendedPrescriptAccepted As Boolean,
                   ByVal recommendedPostscriptPath As String, ByVal recommendedPostscriptArgument As String, ByVal recommendedPostscriptDescription As String, ByVal isRecommendedPostscriptAccepted As Boolean,
                   ByVal requiredPrescriptPath As String, ByVal requiredPrescriptAbortOnFail As Boolean, ByVal requiredPrescriptArgument As String, ByVal requiredPrescriptDescription As String,
                   ByVal requiredPostscriptPath As String, ByVal requiredPostscriptArgument As String, ByVal requiredPostscriptDescription As String)

        InitializeComponent()

        txtBxRecommendedPrescriptPath.Text = recommendedPrescriptPath
        ' The checkbox is enabled only when a path is present, and null and empty count the same.
        ' The Checked value on the next line is still applied when the box is disabled, so the
        ' property returns the caller's flag unchanged.
        chkBxAbortOnRecommendedPreScriptFail.Enabled = Not String.IsNullOrEmpty(txtBxRecommendedPrescriptPath.Text)
        chkBxAbortOnRecommendedPreScriptFail.Checked = recommendedPrescriptAbortOnFail
        txtBxRecommendedPrescriptArgument.Text = recommendedPrescriptArgument
        txtBxRecommendedPrescriptDescription.Text = recommendedPrescriptDescription

        ' This box is only hidden when there is no recommended pre-script. Its Checked state is
        ' still set below, so RecommendedPreScriptAccepted returns the caller's flag even when the
        ' user cannot see it.
        chkBxDisablePrescript.Visible = Not String.IsNullOrEmpty(recommendedPrescriptPath)

        txtBxRecommendedPostscriptPath.Text = recommendedPostscriptPath
        txtBxRecommendedPostscriptArgument.Text = recommendedPostscriptArgument
        txtBxRecommendedPostscriptDescription.Text = recommendedPostscriptDescription
        chkBxDisablePostscript.Visible = Not String.IsNullOrEmpty(recommendedPostscriptPath)
        lnkLblViewRecommendedPrescript.Enabled = Not String.IsNullOrEmpty(recommendedPrescriptPath)
        lnkLblViewRecommendedPostscript.Enabled = Not String.IsNullOrEmpty(recommendedPostscriptPath)

        ' The boxes mean "disable", so the accepted flags are inverted here: accepted True leaves
        ' the box unchecked.
        chkBxDisablePostscript.Checked = Not isRecommendedPostscriptAccepted
        chkBxDisablePrescript.Checked = Not isRecommendedPrescriptAccepted

        ' The required scripts have no disable checkbox. Their only value the caller can read back
        ' is the abort-on-fail flag.
        txtBxRequiredPrescriptPath.Text = requiredPrescriptPath
        chkBxAbortOnRequiredPreScriptFail.Enabled = Not String.IsNullOrEmpty(txtBxRequiredPrescriptPath.Text)
        chkBxAbortOnRequiredPreScriptFail.Checked = requiredPrescriptAbortOnFail
        txtBxRequiredPrescriptArgument.Text = requiredPrescriptArgument
        txtBxRequiredPrescriptDescription.Text = requiredPrescriptDescription

        txtBxRequiredPostscriptPath.Text = requiredPostscriptPath
        txtBxRequiredPostscriptArgument.Text = requiredPostscriptArgument
        txtBxRequiredPostscriptDescription.Text = requiredPostscriptDescription

    End Sub

    Public Property RecommendedPrescriptAbortOnFail() As Boolean
        Get
            Return chkBxAbortOnRecommendedPreScriptFail.Checked
        End Get
        Set(ByVal value As Boolean)
            chkBxAbortOnRecommendedPreScriptFail.Checked = value
        End Set
    End Property


    Public Property RecommendedPostScriptAccepted() As Boolean
        Get
            ' Accepted is the negation of the disable box: a checked box reads as False, an
            ' unchecked box as True.
            Return Not chkBxDisablePostscript.Checked
        End Get
        Set(ByVal value As Boolean)
            chkBxDisablePostscript.Checked = Not value
        End Set
    End Property
    Public Property RecommendedPreScriptAccepted() As Boolean
        Get
            Return Not chkBxDisablePrescript.Checked
        End Get
        Set(ByVal value As Boolean)
            chkBxDisablePrescript.Checked = Not value
        End Set
    End Property


    Public Property RequiredPrescriptAbortOnFail() As Boolean
        Get
            Return chkBxAbortOnRequiredPreScriptFail.Checked
        End Get
        Set(ByVal value As Boolean)
            chkBxAbortOnRequiredPreScriptFail.Checked = value
        End Set
    End Property

    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnOk.Click
        ' For a form shown with ShowDialog, setting DialogResult closes it and that value is
        ' returned. Callers should check for OK before applying the properties.
        DialogResult = DialogResult.OK
    End Sub

    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnCancel.Click
        DialogResult = DialogResult.Cancel
    End Sub

    Private Sub lnkLblViewPrescript_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblViewRecommendedPrescript.LinkClicked
        Try
            ' Process.Start with a file path asks the shell to open it with the program associated
            ' with its type. Any failure, such as a missing file or no association, is shown as
            ' the exception message instead of being passed up. An empty path does nothing.
            If Not String.IsNullOrEmpty(txtBxRecommendedPrescriptPath.Text) Then Process.Start(txtBxRecommendedPrescriptPath.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
    Private Sub lnkLblViewPostscript_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblViewRecommendedPostscript.LinkClicked
        Try
            If Not String.IsNullOrEmpty(txtBxRecommendedPostscriptPath.Text) Then Process.Start(txtBxRecommendedPostscriptPath.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The required-script links follow the same rule as the recommended ones. Their enabled state
    ''' is not set in the constructor, so they stay clickable, and an empty path is skipped.
    ''' </summary>
    Private Sub lnkLblViewRequiredPrescript_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblViewRequiredPrescript.LinkClicked
        Try
            If Not String.IsNullOrEmpty(txtBxRequiredPrescriptPath.Text) Then Process.Start(txtBxRequiredPrescriptPath.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub lnkLblViewRequiredPostscript_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles lnkLblViewRequiredPostscript.LinkClicked
        Try
            If Not String.IsNullOrEmpty(txtBxRequiredPostscriptPath.Text) Then Process.Start(txtBxRequiredPostscriptPath.Text)
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
End Namespace
