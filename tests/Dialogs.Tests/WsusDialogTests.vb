Imports System.IO
Imports AlroRex.Events
Imports AlroRex.Repositories
Imports AlroRex.Services
Imports Microsoft.UpdateServices.Administration
Imports ObmeRen
Imports TordeNia

''' <summary>
''' The dialogs the WSUS options open — "Modify published updates" (ObmeRen FrmUpdatesModificationWizard) and "Show WSUS
''' Unreferenced Folders" — over the program's WSUS service and SDK repository, against the WSUS stand-in of stubs/ in a
''' folder of its own.
''' </summary>
Public Class WsusDialogTests
    Implements IDisposable

    Private ReadOnly _server As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "WsusWizard_" & Guid.NewGuid().ToString("N"))).FullName
    Private ReadOnly _previousFolder As String = Environment.GetEnvironmentVariable(AdminProxy.FolderSetting)

    Public Sub New()
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, _server)
        Directory.CreateDirectory(Path.Combine(_server, "Updates"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable(AdminProxy.FolderSetting, _previousFolder)
        Directory.Delete(_server, True)
    End Sub

    Private Function Service() As WsusService
        Dim events As New EventAggregator()
        Return New WsusService(New SdkWsusRepository(Nothing, events, Nothing), events)
    End Function

    Private Sub Publish(id As Guid, title As String)
        Dim sdp As New SoftwareDistributionPackage With {.PackageId = id, .Title = title, .VendorName = "RallaTix"}
        sdp.ProductNames.Add(title.Split(" "c)(0))
        sdp.Save(Path.Combine(_server, "Updates", id.ToString("D") & ".xml"))
    End Sub

    <Fact>
    Public Sub WizardDeclinesTheCheckedUpdate()
        Publish(Guid.NewGuid(), "Foo 1.0")
        Publish(Guid.NewGuid(), "Bar 2.0")
        Using wizard As New FrmUpdatesModificationWizard(String.Empty, String.Empty, New List(Of Product), False, String.Empty, New EventAggregator(), Service())
            wizard.Show()
            Dim grid = Find(Of DataGridView)(wizard, "DgvUpdates")
            Assert.True(WaitFor(Function() grid.Rows.Count = 2))
            Dim states = Function() grid.Rows.Cast(Of DataGridViewRow)().OrderBy(Function(r) CStr(r.Cells("Title").Value)).Select(Function(r) $"{r.Cells("Title").Value}:{r.Cells("State").Value}").ToArray()
            Assert.DoesNotContain("Declined", String.Join(",", states()))

            grid.Rows.Cast(Of DataGridViewRow)().Single(Function(r) CStr(r.Cells("Title").Value) = "Foo 1.0").Cells("Selected").Value = True
            Assert.Equal("Decline", Find(Of ComboBox)(wizard, "CmbBxModification").SelectedItem)
            Find(Of Button)(wizard, "BtnApply").PerformClick()

            Dim result = Find(Of Label)(wizard, "LblResult")
            Assert.True(WaitFor(Function() result.Text <> String.Empty AndAlso grid.Rows.Count = 2))
            Assert.Equal("Decline applied to 1 update(s).", result.Text)
            Assert.True(WaitFor(Function() states()(1) = "Foo 1.0:Declined"))
            Assert.NotEqual("Bar 2.0:Declined", states()(0))
        End Using
    End Sub

    <Fact>
    Public Sub UnreferencedFoldersAreListedAndDeleted()
        Dim published = Guid.NewGuid()
        Publish(published, "Foo 1.0")
        Dim packages = Path.Combine(_server, "WsusContent", "UpdateServicesPackages")
        Directory.CreateDirectory(Path.Combine(packages, published.ToString("D")))
        Dim orphan = Directory.CreateDirectory(Path.Combine(packages, Guid.NewGuid().ToString("D"))).FullName
        ' A package folder holds the installer in a subfolder of its own.
        Dim content = Directory.CreateDirectory(Path.Combine(orphan, "0")).FullName
        File.WriteAllBytes(Path.Combine(content, "RallaTix-ScriptRunner.exe"), New Byte(1023) {})
        File.WriteAllBytes(Path.Combine(content, "setup.msi"), New Byte(1572864 - 1024 - 1) {})

        Using dialog As New FrmUnreferencedFolders(Service())
            dialog.Show()
            Dim grid = Find(Of DataGridView)(dialog, "DgvFolders")
            Assert.True(WaitFor(Function() grid.Rows.Count = 1))
            Assert.Equal(orphan, CStr(grid.Rows(0).Cells("Path").Value))
            Assert.Equal("setup.msi", CStr(grid.Rows(0).Cells("File").Value))

            Find(Of Button)(dialog, "BtnSelectAll").PerformClick()
            Dim messages = AnswerMessageBoxes(Sub() Find(Of Button)(dialog, "BtnDeleteSelected").PerformClick(), DialogResult.Yes)

            Assert.Equal(2, messages.Count)
            Assert.Equal($"1 folders deleted [{1.5:0.00} MB]", messages(1))
            Assert.Equal(0, grid.Rows.Count)
        End Using
        Assert.False(Directory.Exists(orphan))
        Assert.True(Directory.Exists(Path.Combine(packages, published.ToString("D"))))
    End Sub

End Class
