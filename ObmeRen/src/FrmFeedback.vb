' A feedback dialog that sets its heading, and whether the app-log option is shown, from the
' feedback kind passed to the constructor. The caller reads the entered name, email, comment, both
' include flags and the screenshot path through read-only properties. The constructor lists one
' entry per monitor and reserves a random file path in the system temp folder. Checking the
' screenshot box with a screen selected, changing the selection, or clicking refresh captures that
' monitor to this path and shows it as a preview. OK is enabled only while the comment is
' non-empty.
Imports CylaTra
Namespace ObmeRen
Public Class FrmFeedBack
    ''' <summary>
    ''' Fixed in the constructor, so each capture overwrites the same file and only the latest
    ''' screenshot is kept.
    ''' </summary>
    Private _ScreenshotFile As String = String.Empty

    Public Sub New(ByVal feedbackKind As FeedbackType)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Select Case feedbackKind
            Case FeedbackType.Smile
                LblTitle.Text = "We love feedback! What did we do well?"
            Case FeedbackType.Frown
                LblTitle.Text = "We love feedback! How can we improve?"
                ' Only the Frown kind reveals the app-log option; other kinds keep the designer's
                ' visibility.
                ChkBxIncludeAppLog.Visible = True
            Case Else
                LblTitle.Text = "We love feedback! Any comment to share with us?"
        End Select

        LblCharacterCount.Text = CStr(TxtBxComment.MaxLength)

        'Screenshot
        For i As Integer = 0 To Screen.AllScreens.Length - 1
            ' Item text equals its position, so the selected index maps directly onto
            ' Screen.AllScreens in TakeScreenshot.
            CmbBxScreenIndex.Items.Add(i.ToString())
        Next
        Dim TempFolder As String = CylaTra.FileSystem.GetSystemTempFolder()
        ' GetRandomFileName only builds a name; no file exists at this path until the first
        ' capture saves one.
        _ScreenshotFile = System.IO.Path.Combine(TempFolder, System.IO.Path.GetRandomFileName)

    End Sub

    Public ReadOnly Property CustomerName As String
        Get
            Return TxtBxName.Text
        End Get
    End Property
    Public ReadOnly Property CustomerEmail As String
        Get
            Return TxtBxEmail.Text
        End Get
    End Property
    Public ReadOnly Property CustomerComment As String
        Get
            Return TxtBxComment.Text
        End Get
    End Property
    Public ReadOnly Property IncludeAppLog As Boolean
        Get
            Return ChkBxIncludeAppLog.Checked
        End Get
    End Property
    Public ReadOnly Property IncludeScreenshot As Boolean
        Get
            Return ChkBxIncludeScreenshot.Checked
        End Get
    End Property
    Public ReadOnly Property ScreenshotFile As String
        Get
            Return _ScreenshotFile
        End Get
    End Property
    ''' <summary>
    ''' Builds a bitmap the size of the monitor's bounds, copies the screen into it, saves it, then
    ''' swaps it into the preview; any exception is shown in a message box.
    ''' </summary>
    Private Sub TakeScreenshot(ByVal screenIndex As Integer)
        Try
            Dim selectedScreen As Screen = Screen.AllScreens(screenIndex)
            Dim bmp As New Bitmap(selectedScreen.Bounds.Width, selectedScreen.Bounds.Height)
            Using graph As Graphics = Graphics.FromImage(bmp)
                ' The source origin is the monitor's position on the virtual desktop, which can be
                ' negative for a monitor left of the primary one.
                graph.CopyFromScreen(selectedScreen.Bounds.X, selectedScreen.Bounds.Y, 0, 0, selectedScreen.Bounds.Size, CopyPixelOperation.SourceCopy)
            End Using
            bmp.Save(ScreenshotFile)
            Dim oldImage As Image = PctBxScreenshot.BackgroundImage
            PctBxScreenshot.BackgroundImage = bmp
            ' The previous preview is disposed only after the replacement is assigned, so the
            ' control never holds a disposed image.
            If oldImage IsNot Nothing Then oldImage.Dispose()
        Catch ex As Exception
            MessageBox.Show($"Unable to take a screenshot: {ex.Message}", "", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub TxtBxComment_TextChanged(sender As Object, e As EventArgs) Handles TxtBxComment.TextChanged
        BtnOk.Enabled = Not String.IsNullOrEmpty(Me.TxtBxComment.Text)
        TxtBxComment.BackColor = If(String.IsNullOrEmpty(Me.TxtBxComment.Text), Color.LightYellow, SystemColors.Window)
        ' Shows characters remaining; the format pads to two digits, so 5 left reads 05 and 1200
        ' reads 1,200 with a culture-dependent separator.
        LblCharacterCount.Text = String.Format("{0:0,0}", TxtBxComment.MaxLength - TxtBxComment.Text.Length)
    End Sub

    Private Sub LnkLblIdeaPortal_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) _
        Handles LnkLblIdeaPortal.LinkClicked
        FrmSettings.StartNewProcess("https://ideas.vendor.example/?category=6706577541791499715&sort=recent")
    End Sub
    Private Sub ChkBxIncludeScreenshot_CheckedChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ChkBxIncludeScreenshot.CheckedChanged
        CmbBxScreenIndex.Enabled = ChkBxIncludeScreenshot.Checked
        ' Refresh needs both a checked box and a chosen screen, the same condition that guards the
        ' capture below.
        PctBxRefresh.Enabled = ChkBxIncludeScreenshot.Checked AndAlso CmbBxScreenIndex.SelectedIndex <> -1
        If ChkBxIncludeScreenshot.Checked AndAlso CmbBxScreenIndex.SelectedIndex <> -1 Then
            TakeScreenshot(CmbBxScreenIndex.SelectedIndex)
        End If
    End Sub
    Private Sub CmbBxScreenIndex_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles CmbBxScreenIndex.SelectedIndexChanged
        PctBxRefresh.Enabled = ChkBxIncludeScreenshot.Checked AndAlso CmbBxScreenIndex.SelectedIndex <> -1
        TakeScreenshot(CmbBxScreenIndex.SelectedIndex)
    End Sub

    Private Sub PctBxRefresh_Click(sender As Object, e As EventArgs) Handles PctBxRefresh.Click
        If ChkBxIncludeScreenshot.Checked AndAlso CmbBxScreenIndex.SelectedIndex <> -1 Then
            TakeScreenshot(CmbBxScreenIndex.SelectedIndex)
        End If
    End Sub

    Public Enum FeedbackType
        Smile = 0
        Frown = 1
        Comment = 2
    End Enum
End Class
End Namespace
