' The settings encrypt secrets with keys kept in the service's registry key (Mono's registry).
Public Class CoreSettingsTests
    Implements IDisposable

    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())

    Public Sub New()
        Directory.CreateDirectory(_folder)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub MissingFileIsCreatedAndSavedSettingsLoadBack()
        Dim file = Path.Combine(_folder, CoreSettings.DefaultSettingsFilename)
        Dim settings As New CoreSettings(file)
        Assert.True(IO.File.Exists(file))

        settings.ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth
        settings.ProxyUrl = "proxy.example"
        settings.ProxyPort = 3128
        settings.ProxyLogin = "user"
        settings.ProxyPassword = "secret"
        settings.ScheduleMethod = SyncScheduleType.Weekly
        settings.Save()
        Assert.DoesNotContain("secret", IO.File.ReadAllText(file))

        Dim loaded As New CoreSettings(file)
        Assert.Equal(ProxyMethods.ExpliciteProxyWithAuth, loaded.ProxyMethod)
        Assert.Equal("proxy.example", loaded.ProxyUrl)
        Assert.Equal(3128, loaded.ProxyPort)
        Assert.Equal("user", loaded.ProxyLogin)
        Assert.Equal("secret", loaded.ProxyPassword)
        Assert.Equal(SyncScheduleType.Weekly, loaded.ScheduleMethod)
    End Sub

    <Fact>
    Public Sub UnknownVersionAppliesNothing()
        Dim file = Path.Combine(_folder, CoreSettings.DefaultSettingsFilename)
        Dim settings As New CoreSettings(file)
        settings.ProxyMethod = ProxyMethods.ExpliciteProxyWithoutAuth
        settings.Save()
        IO.File.WriteAllText(file, IO.File.ReadAllText(file).Replace("version=""1.0""", "version=""2.0"""))

        Assert.Equal(ProxyMethods.NoProxy, New CoreSettings(file).ProxyMethod)
    End Sub

    <Fact>
    Public Sub SplitProductsMatchOnlyTheirOwnUpdateTitles()
        Dim file = Path.Combine(_folder, CoreSettings.DefaultSettingsFilename)
        IO.File.WriteAllText(file, "<RallaTix-Settings version=""1.0""><SearchPatterns>" &
                             "<SearchPattern vendor=""Adobe Systems, Inc."" product=""Adobe Acrobat DC"" />" &
                             "<SearchPattern vendor=""Splunk, Inc."" product=""Splunk Universal Forwarder (x86)"" />" &
                             "</SearchPatterns></RallaTix-Settings>")

        Dim patterns = New CoreSettings(file).UpdatableApplications
        Assert.False(patterns.Single(Function(p) p.Product = "Adobe Acrobat DC Continuous").IsMatch("Adobe Acrobat DC Update 20.001.30005"))
        Assert.True(patterns.Single(Function(p) p.Product = "Splunk Universal Forwarder 8 (x86)").IsMatch("Splunk Universal Forwarder 8.2.6 (MSI-x86)"))
    End Sub
End Class
