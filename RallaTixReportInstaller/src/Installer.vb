' Collects SSRS folder and server names, runs the bundled Setup.ps1 with them through PowerShell,
' and closes once the script exits. Each value is passed through QuoteArgument so it arrives as a
' single argument.
Imports System.Text.RegularExpressions

Public Class Installer
    Private Sub Btn_StartReportInstall_Click(sender As Object, e As EventArgs) Handles Btn_StartReportInstall.Click
        ' The site-code box needs at least three characters and the server box must be non-empty;
        ' the other three folder boxes are passed unchecked.
        If TextBox_SiteCode.TextLength < 3 Or TextBox_SSRS.TextLength = 0 Then
            MsgBox("Enter a valid ConfigMgr Root SSRS Folder Name or SQL Reporting Server name", MsgBoxStyle.Exclamation, "Enter Valid Information")
            Exit Sub
        End If
        Me.Visible = False
        ' Passing True makes Shell wait until PowerShell exits, so the form closes only after
        ' setup finishes.
        Shell("powershell.exe -ExecutionPolicy ByPass -file """ & Application.StartupPath & "\Setup.ps1"" -SSRSSCCMFolderName " & QuoteArgument(TextBox_SiteCode.Text) & " -SSRSServerName " & QuoteArgument(TextBox_SSRS.Text) & " -ReportManagerFolder " & QuoteArgument(TextBox_SSRSManagerFolder.Text) & " -WebServiceFolder " & QuoteArgument(TextBox_WebServiceFolder.Text) & " -CustomReportFolder " & QuoteArgument(TextBox_ReportFolder.Text), AppWinStyle.NormalFocus, True)
        Me.Close()
    End Sub

    'Wraps a value in quotes so that it reaches the script as one literal argument.
    Private Shared Function QuoteArgument(value As String) As String
        ' Backslashes before a quote are doubled and the quote is escaped, e.g. a\"b becomes
        ' a\\\"b.
        Dim escaped As String = Regex.Replace(value, "(\\*)""", "$1$1\""")
        ' Trailing backslashes are doubled so that C:\x\ becomes "C:\x\\" and does not escape the
        ' closing quote.
        escaped = Regex.Replace(escaped, "(\\+)$", "$1$1")
        Return """" & escaped & """"
    End Function

    Private Sub Btn_ReadMe_Click(sender As Object, e As EventArgs) Handles Btn_ReadMe.Click
        ' Passing False returns without waiting for the editor to close.
        Shell("notepad.exe """ & Application.StartupPath & "\ReadMe.txt""", AppWinStyle.NormalFocus, False)
    End Sub

    Private Sub Button_Instructions_Click(sender As Object, e As EventArgs) Handles Button_Instructions.Click
        Shell("""C:\Program Files\Windows NT\Accessories\wordpad.exe"" """ & Application.StartupPath & "\Instructions.rtf""", AppWinStyle.NormalFocus, False)
    End Sub

    Private Sub Installer_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
