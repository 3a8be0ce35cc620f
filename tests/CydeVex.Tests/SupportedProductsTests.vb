Public Class SupportedProductsTests

    <Fact>
    Public Sub ProductsAreReadAndFilteredByCapability()
        Dim file = Path.Combine(Path.GetTempPath(), $"{Guid.NewGuid()}.xml")
        IO.File.WriteAllText(file,
            "<SupportedProducts>" &
            "<Vendor name=""Vendor A"">" &
            "<Product name=""Both""><Capability>UpdateAndInstall</Capability><KillProcessList>a.exe</KillProcessList>" &
            "<Self-Updater><Service Action=""stop"">svc</Service><Unknown/></Self-Updater></Product>" &
            "<Product name=""NoRunner""><Capability>UpdateAndInstall</Capability><NoScriptRunner/></Product>" &
            "<Product name=""UpdateOnly""><Capability>Update</Capability></Product>" &
            "</Vendor>" &
            "<Vendor name=""Adobe Systems, Inc.""><Product name=""Adobe Flash Player""><Capability>UpdateAndInstall</Capability></Product></Vendor>" &
            "</SupportedProducts>")
        Try
            Dim vendors = SupportedProductHandler.GetSupportedProducts(file, Product.Capabilities.Install)
            Dim p = Assert.Single(Assert.Single(vendors).Products)
            Assert.Equal("Both", p.Name)
            Assert.Equal("Vendor A", p.VendorName)
            Assert.Equal(ServiceAction.ServiceOperation.Shutdown, DirectCast(Assert.Single(p.SelfUpdaterActions), ServiceAction).Operation)

            Assert.Equal(3, SupportedProductHandler.GetSupportedProducts(file, Product.Capabilities.Update)(0).Products.Count)
        Finally
            IO.File.Delete(file)
        End Try
    End Sub

    <Fact>
    Public Sub CopiedOptionsAreMaskedByWhatTheProductSupports()
        Dim source As New RightClickOptions With {.IsKillSwitchEnabled = True, .IsLoggingEnabled = True, .TransformFile = "t.mst", .MetaData = True, .RepublishUpdate = True}
        Dim exe As New Product("exe", "", "") With {.InstallerType = Product.InstallerTypeOptions.EXE}
        exe.CopyAvailableRightClickOptions(source)
        Assert.False(exe.RightClickOptions.IsKillSwitchEnabled)
        Assert.False(exe.RightClickOptions.IsLoggingEnabled)
        Assert.Equal("", exe.RightClickOptions.TransformFile)
        Assert.False(exe.RightClickOptions.RepublishUpdate)

        Dim msi As New Product("msi", "", "") With {.InstallerType = Product.InstallerTypeOptions.MSI, .KillProcessList = "a.exe", .SupportsLogging = True}
        msi.CopyAvailableRightClickOptions(source)
        Assert.True(msi.RightClickOptions.IsKillSwitchEnabled)
        Assert.True(msi.RightClickOptions.IsLoggingEnabled)
        Assert.Equal("t.mst", msi.RightClickOptions.TransformFile)
    End Sub

    <Fact>
    Public Sub ProductIsIgnoredUnlessItHasEveryRequestedCapability()
        Dim p As New Product("p", "", "") With {.Capability = Product.Capabilities.Update}
        Assert.True(p.ShouldBeIgnored(Product.Capabilities.Install, False))
        Assert.False(p.ShouldBeIgnored(Product.Capabilities.Update, False))
        p.Capability = Product.Capabilities.UpdateAndInstall
        p.IsScriptRunnerAllowed = False
        Assert.True(p.ShouldBeIgnored(Product.Capabilities.Install, False))
        p.IsScriptRunnerAllowed = True
        p.ExcludeIntuneUpdates = True
        Assert.True(p.ShouldBeIgnored(Product.Capabilities.Update, True))
        Assert.False(p.ShouldBeIgnored(Product.Capabilities.UpdateAndInstall, False))
    End Sub

    <Fact>
    Public Sub AddingFilesAndFoldersToACloneLeavesTheOriginalUnchanged()
        Dim original As New RightClickOptions()
        Dim copy = original.Clone()
        copy.AdditionalFiles.Add("setup.ini")
        copy.AdditionalFolders.Add("data")

        Assert.Empty(original.AdditionalFiles)
        Assert.Empty(original.AdditionalFolders)
        Assert.False(copy.Equals(original))
    End Sub
End Class
