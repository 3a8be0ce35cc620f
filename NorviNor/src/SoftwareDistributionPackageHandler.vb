' Reads and rewrites the first installable item of a software distribution package, whatever its
' installer kind. GetInstallableItemType classifies that item as command-line (EXE), Windows
' Installer (MSI) or patch (MSP). Each getter and setter dispatches on that result to the matching
' property, so all of them rely on the item being one of those three exact types. Other helpers
' install a fixed return-code table for command-line items and strip a marker prefix from titles.
Imports Microsoft.UpdateServices.Administration
Imports VellaRix

Namespace NorviNor
Public Module SoftwareDistributionPackageHandler

    ''' <summary>
    ''' Title prefix removed by ClearPrependingTitle; it is written in lowercase because the title
    ''' is lowercased before the comparison.
    ''' </summary>
    Private Const _prependString As String = "baseinstallonlynotforupdating_"
    Public Enum InstallableItemType
        EXE
        MSI
        MSP
    End Enum

    ''' <summary>
    ''' Compares the exact runtime type with Is, so a class derived from one of the three item types
    ''' is not recognised and throws. Only item 0 is inspected, so a package with no installable
    ''' items cannot be classified.
    ''' </summary>
    Public Function GetInstallableItemType(ByRef sdp As SoftwareDistributionPackage) As InstallableItemType
        Dim theType = sdp.InstallableItems(0).GetType()
        If theType Is GetType(WindowsInstallerItem) Then
            Return InstallableItemType.MSI
        ElseIf theType Is GetType(WindowsInstallerPatchItem) Then
            Return InstallableItemType.MSP
        ElseIf theType Is GetType(CommandLineItem)
            Return InstallableItemType.EXE
        Else
            Throw New ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.")
        End If
    End Function

    ''' <summary>
    ''' EXE items keep their arguments in Arguments, while MSI and MSP items use InstallCommandLine;
    ''' a missing value comes back as an empty string, never Nothing.
    ''' </summary>
    Public Function GetMainArg(ByRef sdp As SoftwareDistributionPackage) As String
        Dim mainArg As String = String.Empty
        Select Case GetInstallableItemType(sdp)
            Case InstallableItemType.EXE
                mainArg = DirectCast(sdp.InstallableItems(0), CommandLineItem).Arguments
            Case InstallableItemType.MSI
                mainArg = DirectCast(sdp.InstallableItems(0), WindowsInstallerItem).InstallCommandLine
            Case InstallableItemType.MSP
                mainArg = DirectCast(sdp.InstallableItems(0), WindowsInstallerPatchItem).InstallCommandLine
            Case Else
                Throw New ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.")
        End Select
        If String.IsNullOrEmpty(mainArg) Then Return String.Empty
        Return mainArg
    End Function

    ''' <summary>
    ''' Same dispatch as GetMainArg, but returns the file the item runs: the executable name for
    ''' EXE, and the installer or patch file for MSI and MSP.
    ''' </summary>
    Public Function GetMainFile(ByRef sdp As SoftwareDistributionPackage) As String
        Dim mainfile As String = String.Empty
        Select Case GetInstallableItemType(sdp)
            Case InstallableItemType.EXE
                mainfile = DirectCast(sdp.InstallableItems(0), CommandLineItem).CommandLineExecutableName
            Case InstallableItemType.MSI
                mainfile = DirectCast(sdp.InstallableItems(0), WindowsInstallerItem).WindowsInstallerFile
            Case InstallableItemType.MSP
                mainfile = DirectCast(sdp.InstallableItems(0), WindowsInstallerPatchItem).WindowsInstallerPatchFileName
            Case Else
                Throw New ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.")
        End Select
        If String.IsNullOrEmpty(mainfile) Then Return String.Empty
        Return mainfile
    End Function

    Public Sub UpdateCommandLine(ByRef sdp As SoftwareDistributionPackage, newCommandLine As String)
        ' Any failure, including an item that cannot be classified, is logged and swallowed here,
        ' so the caller cannot tell whether the command line changed. UpdateMainFile lets the same
        ' exception reach its caller.
        Try
            Select Case GetInstallableItemType(sdp)
                Case InstallableItemType.EXE
                    DirectCast(sdp.InstallableItems(0), CommandLineItem).Arguments = newCommandLine
                Case InstallableItemType.MSI
                    DirectCast(sdp.InstallableItems(0), WindowsInstallerItem).InstallCommandLine = newCommandLine
                Case InstallableItemType.MSP
                    DirectCast(sdp.InstallableItems(0), WindowsInstallerPatchItem).InstallCommandLine = newCommandLine
                Case Else
                    Throw New ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.")
            End Select
        Catch ex As Exception
            Logger.Write(String.Format("{0} {1}", My.Resources.Resources.Err_UpdatingCommandLine, ex.Message), Logger.Severity.Errors)
        End Try
    End Sub

    Public Sub UpdateMainFile(ByRef sdp As SoftwareDistributionPackage, newMainFile As String)
        Select Case GetInstallableItemType(sdp)
            Case InstallableItemType.EXE
                DirectCast(sdp.InstallableItems(0), CommandLineItem).CommandLineExecutableName = newMainFile
            Case InstallableItemType.MSI
                DirectCast(sdp.InstallableItems(0), WindowsInstallerItem).WindowsInstallerFile = newMainFile
            Case InstallableItemType.MSP
                DirectCast(sdp.InstallableItems(0), WindowsInstallerPatchItem).WindowsInstallerPatchFileName = newMainFile
            Case Else
                Throw New ArgumentOutOfRangeException("sdp", "Couldn't infer Installable Item type.")
        End Select
    End Sub

    Public Sub SetStandardReturnCodes(ByRef sdp As SoftwareDistributionPackage)
        ' Only command-line items get this table; MSI and MSP items are left untouched.
        If GetInstallableItemType(sdp) <> InstallableItemType.EXE Then Exit Sub
        Dim cmdInstallItem = TryCast(sdp.InstallableItems(0), CommandLineItem)

        ' Existing codes are discarded first, so repeated calls always leave exactly three
        ' entries: 0 succeeds without a reboot, while 1641 and 3010 succeed but flag a reboot.
        cmdInstallItem.ReturnCodes.Clear()
        cmdInstallItem.ReturnCodes.Add(GetReturnCode(0, InstallationResult.Succeeded, False))
        cmdInstallItem.ReturnCodes.Add(GetReturnCode(1641, InstallationResult.Succeeded, True))
        cmdInstallItem.ReturnCodes.Add(GetReturnCode(3010, InstallationResult.Succeeded, True))
    End Sub

    Public Sub ClearPrependingTitle(ByRef sdp As SoftwareDistributionPackage)
        ' The match ignores case; for example, "BaseInstallOnlyNotForUpdating_Tool" becomes
        ' "Tool". Titles without the prefix are left as they are.
        If sdp.Title.ToLower.StartsWith(_prependString) Then
            sdp.Title = sdp.Title.Substring(_prependString.Length)
        End If
    End Sub

    ''' <summary>
    ''' Builds one entry for the table that SetStandardReturnCodes installs.
    ''' </summary>
    Private Function GetReturnCode(code As Integer, result As InstallationResult, rebootRequired As Boolean) As ReturnCode
        Return New ReturnCode() With {
            .ReturnCodeValue = code,
            .InstallationResult = result,
            .IsRebootRequired = rebootRequired}
    End Function

End Module
End Namespace
