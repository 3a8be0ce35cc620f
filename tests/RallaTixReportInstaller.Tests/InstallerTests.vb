Imports System.Diagnostics
Imports System.IO
Imports RallaTix_Report_Installer

Public Class InstallerTests

    <Fact>
    Public Sub StartupOpensTheInstallerWindow()
        ' My.Application opens the Installer form and runs until it is closed.
        Dim exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "RallaTixReportInstaller.exe")
        Using p = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            Try
                Assert.False(p.WaitForExit(5000))
            Finally
                If Not p.HasExited Then p.Kill()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub EmptyServerNameIsRefusedAndTheFormStays()
        Dim form As New Installer()
        form.Show()
        form.Controls("TextBox_SiteCode").Text = "CM1"
        form.Controls("TextBox_SSRS").Text = ""
        Dim message As String = Nothing
        ' The refusal is a message box; the timer reads its title and closes it.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick,
            Sub()
                For Each open As Form In Application.OpenForms
                    If open IsNot form Then
                        message = open.Text
                        open.Close()
                        timer.Stop()
                        Exit For
                    End If
                Next
            End Sub
        timer.Start()

        CType(form.Controls("Btn_StartReportInstall"), Button).PerformClick()

        Assert.Equal("Enter Valid Information", message)
        Assert.True(form.Visible)
        form.Close()
    End Sub
End Class
