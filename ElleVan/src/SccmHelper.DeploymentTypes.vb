' Builds a Configuration Manager script deployment type from an SmsApplication record, and adds
' helpers for OS requirement rules, exit codes, catalog display data and provider connection
' details. CreateDeploymentType is the main path. It fills a ScriptInstaller with command lines, a
' PowerShell detection script, merged exit codes, folder content and runtime settings, and can add
' processes to close. It then wraps the installer in a DeploymentType and passes that to
' AddOsRequirements. Several optional properties are set inside empty Try/Catch blocks, so a bad
' value leaves that property unset or partly set instead of stopping the build.
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.DesiredConfigurationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Expressions
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement.Rules
Imports PelbeFen
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia

Partial Public Class SccmHelper
    ''' <summary>
    ''' The install command is fixed and does not depend on smsApp. The settings for runtime,
    ''' visibility, restart, context and logon are applied only when content can be created from
    ''' SourcePath.
    ''' </summary>
    Private Function CreateDeploymentType(ByRef smsApp As SmsApplication) As DeploymentType
        Dim smsInstaller As New ScriptInstaller With {
                .InstallCommandLine = "RallaTix-ScriptRunner.exe /InstallPackage"
            }

        ' Check to see if MsiProductCode is present.  If it is add repair command line
        If (Not String.IsNullOrEmpty(smsApp.MsiProductCode)) Then
            Try
                ' For a product code P this produces "msiexec.exe /f P /q", a quiet repair of the
                ' installed MSI.
                smsInstaller.RepairCommandLine = String.Format("msiexec.exe /f {0} /q", smsApp.MsiProductCode)
            Catch
            End Try
        End If

        ' Add Uninstall command line if it's not explicitly denied
        If Not String.IsNullOrEmpty(smsApp.MsiProductCode) OrElse smsApp.CanBeUninstalled Then
            ' An uninstall command is set whenever an MSI product code exists, even if
            ' CanBeUninstalled is false.
            Try
                smsInstaller.UninstallCommandLine = "RallaTix-ScriptRunner.exe /UninstallPackage"
            Catch
            End Try
        End If

        smsInstaller.RedirectCommandLine = smsApp.RunAs32On64
        ' The language is stored as the enum member's name, "PowerShell", rather than as a number.
        smsInstaller.DetectionScript = New Script With {
                .Text = smsApp.PowerShellDetectionScript,
                .Language = ScriptLanguage.PowerShell.ToString()
            }

        Dim velverenExitCodes = GetVelverenDefinedExitCodes(smsApp)
        Dim customerExitCodes = GetCustomerDefinedExitCodes(smsApp)

        ' With customer codes present, the installer's existing list is cleared, so only customer
        ' codes and the built-in codes added below remain. With none, the existing entries are
        ' kept.
        If customerExitCodes.Any() Then
            smsInstaller.ExitCodes.Clear()
            For Each customerExitCode As ExitCode In customerExitCodes
                Logger.Write($"{customerExitCode.Description} exit code [Code: {customerExitCode.Code}] [Type: {customerExitCode.Class}]")
                smsInstaller.ExitCodes.Add(customerExitCode)
            Next
        End If

        For Each rallaTixExitCode As ExitCode In velverenExitCodes
            ' A RallaTix code is added only when no entry with that code already exists, so it
            ' never overrides a customer definition.
            If Not smsInstaller.ExitCodes.Any(Function(item) item.Code = rallaTixExitCode.Code) Then
                Logger.Write($"RallaTix defined exit code [Code: {rallaTixExitCode.Code}] [Type: {rallaTixExitCode.Class}]")
                smsInstaller.ExitCodes.Add(rallaTixExitCode)
            End If
        Next

        ' If no content is returned, the block below is skipped and every setting inside it keeps
        ' the installer's defaults.
        Dim appContent As Content =
            ContentImporter.CreateContentFromFolder(smsApp.SourcePath)

        If appContent IsNot Nothing Then

            ' When allowed, clients on a slow network still download the content and may fall back
            ' to an unprotected distribution point.
            If smsApp.AllowDPFromSiteDefaultBoundary Then
                appContent.OnSlowNetwork = ContentHandlingMode.Download
                appContent.FallbackToUnprotectedDP = True
            End If

            smsInstaller.Contents.Add(appContent)
            smsInstaller.InstallContent = New ContentRef(appContent)
            ' Clamped to 0..32767, so an estimate of 40000 becomes 32767 and -5 becomes 0.
            smsInstaller.ExecuteTime = Math.Max(Math.Min(smsApp.EstimatedRuntime, 32767), 0)
            ' Clamped to 15..720, so 5 becomes 15, 1000 becomes 720 and 120 stays 120.
            smsInstaller.MaxExecuteTime = Math.Max(Math.Min(smsApp.MaxRuntime, 720), 15)
            ' This line and the two after it map one enum to another by member name. Each source
            ' value's name must also exist in the target enum. An undefined value or a missing
            ' name makes Enum.Parse throw, and nothing here catches that.
            smsInstaller.UserInteractionMode = CType([Enum].Parse(GetType(UserInteractionMode), [Enum].GetName(GetType(ProgramVisibility), smsApp.ProgramVisibility)), UserInteractionMode)
            smsInstaller.PostInstallBehavior = CType([Enum].Parse(GetType(PostExecutionBehavior), [Enum].GetName(GetType(RestartBehavior), smsApp.RestartBehavior)), PostExecutionBehavior)
            smsInstaller.ExecutionContext = CType([Enum].Parse(GetType(ExecutionContext), [Enum].GetName(GetType(InstallationBehavior), smsApp.InstallationBehavior)), ExecutionContext)
            smsInstaller.RequiresLogOn = GetLogonRequirement(smsApp.LogonRequirement)
            smsInstaller.RequiresUserInteraction = smsApp.AllowUserInteraction
        End If

        ' Processes to close are added only when SupportsInstallBehavior is set and KillProcess
        ' holds text.
        If SupportsInstallBehavior AndAlso Not String.IsNullOrEmpty(smsApp.KillProcess) Then
            FillProcessList(smsApp.KillProcess, smsInstaller)
        End If

        ' The OS requirements need the finished deployment type, so AddOsRequirements runs only
        ' after the installer is wrapped.
        Dim newDeploymentType = New DeploymentType(smsInstaller, "Script", "Native") With {
            .Title = smsApp.Title
        }
        AddOsRequirements(smsApp, newDeploymentType)
        Return newDeploymentType
    End Function

    ''' <summary>
    ''' OnlyLoggedOn maps to True and NoUserLoggedOn to False. LoggedOnOrOff, and any value not
    ''' listed, gives Nothing, which sets no logon requirement.
    ''' </summary>
    Public Shared Function GetLogonRequirement(logonRequirement As LogonRequirement) As Boolean?
        Dim logonReq As Boolean? = Nothing

        Select Case logonRequirement
        Case Enums.LogonRequirement.OnlyLoggedOn
            logonReq = True
        Case Enums.LogonRequirement.LoggedOnOrOff
            logonReq = Nothing
        Case Enums.LogonRequirement.NoUserLoggedOn
            logonReq = False
        End Select

        Return logonReq
    End Function

    ''' <summary>
    ''' Each process is wrapped in its own Try, so one bad entry is logged and skipped while the
    ''' rest are still added. For "app.exe|Tool.EXE" the display names are "app" and "Tool.EXE",
    ''' because the ".exe" removal is case-sensitive.
    ''' </summary>
    Private Sub FillProcessList(processList As String, ByRef installer As ScriptInstaller)
        Try
            For Each proc In GetProcessToKill(processList)
                Try
                    Logger.Write($"{My.Resources.Resources.Debug_ProcessToKill} {proc}", Logger.Severity.Debug)
                    Dim displayName As New ProcessDisplayName With {
                            .DisplayName = proc.Replace(".exe", String.Empty),
                            .Language = "En"
                        }

                    Dim procInfo As New ProcessInformation With {
                            .Name = proc
                        }
                    procInfo.DisplayInfo.Add(displayName)

                    installer.InstallProcessDetection.ProcessList.Add(procInfo)
                Catch ex As Exception
                    Logger.Write($"An error occurred while adding an executable file to close. {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
                End Try
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while adding an executable file to close. {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Only platform IDs that begin with "windows/all_x86" are kept, compared in lower case, and
    ''' they are combined with OneOf. The annotation reads "Operating System One of {All x86 Win10}"
    ''' for a requirement named Win10, or "{All x86}" when it is None. Each call makes a rule with a
    ''' fresh GUID name.
    ''' </summary>
    Private Function Get32BitOSFilteringRule(requiredOs As OSRequirement, excludeWindows10 As Boolean) As Rule
        Dim exprColl As New CustomCollection(Of RuleExpression)

        For Each platform As OSDetails In GetWindowsSupportedPlatforms("I386", requiredOs, excludeWindows10)
            If platform.UniqueID.ToLower().StartsWith("windows/all_x86") Then
                exprColl.Add(New RuleExpression(platform.UniqueID))
            End If
        Next

        Dim [osExpr] As New OperatingSystemExpression(ExpressionOperators.ExpressionOperator.OneOf, [exprColl])
        Return New Rule(($"Rule_{Guid.NewGuid():D}"), NoncomplianceSeverity.None, New Annotation($"Operating System One of {{All x86{If(requiredOs <> OSRequirement.None, $" {requiredOs.ToString()}", "")}}}", Nothing, Nothing, Nothing), [osExpr])
    End Function

    ''' <summary>
    ''' This matches the x86 variant, except that it also accepts the multisession enterprise
    ''' platform IDs for Windows 10 and 11 and later.
    ''' </summary>
    Private Function Get64BitOSFilteringRule(requiredOs As OSRequirement, excludeWindows10 As Boolean) As Rule
        Dim exprColl As New CustomCollection(Of RuleExpression)

        For Each platform As OSDetails In GetWindowsSupportedPlatforms("x64", requiredOs, excludeWindows10)
            If platform.UniqueID.ToLower().StartsWith("windows/all_x64") OrElse
               platform.UniqueID.ToLower().StartsWith("windows/all_multisession_enterprise_windows_10_higher") OrElse
               platform.UniqueID.ToLower().StartsWith("windows/all_multisession_enterprise_windows_11_higher") Then
                exprColl.Add(New RuleExpression(platform.UniqueID))
            End If
        Next

        Dim [osExpr] As New OperatingSystemExpression(ExpressionOperators.ExpressionOperator.OneOf, [exprColl])
        Return New Rule(($"Rule_{Guid.NewGuid():D}"), NoncomplianceSeverity.None, New Annotation($"Operating System One of {{All x64{If(requiredOs <> OSRequirement.None, $" {requiredOs.ToString()}", "")}}}", Nothing, Nothing, Nothing), [osExpr])
    End Function

    ''' <summary>
    ''' An empty architecture string is passed, and every "windows/all_" ID is accepted. Unlike the
    ''' x86 and x64 rules, the annotation always shows the requiredOs name, including None.
    ''' </summary>
    Private Function GetOSFilteringRule(requiredOs As OSRequirement, excludeWindows10 As Boolean) As Rule
        Dim exprColl As New CustomCollection(Of RuleExpression)

        For Each platform As OSDetails In GetWindowsSupportedPlatforms(String.Empty, requiredOs, excludeWindows10)
            If platform.UniqueID.ToLower().StartsWith("windows/all_") Then
                exprColl.Add(New RuleExpression(platform.UniqueID))
            End If
        Next

        Dim [osExpr] As New OperatingSystemExpression(ExpressionOperators.ExpressionOperator.OneOf, [exprColl])
        Return New Rule(("Rule_" + Guid.NewGuid().ToString("D")), NoncomplianceSeverity.None, New Annotation($"Operating System One of {{{requiredOs}}}", Nothing, Nothing, Nothing), [osExpr])
    End Function

    ''' <summary>
    ''' Every Windows 10 platform is combined with NoneOf, so the rule is met only on an OS outside
    ''' that list.
    ''' </summary>
    Private Function GetWindows10ExlusionRule() As Rule
        Dim exprColl As New CustomCollection(Of RuleExpression)

        For Each platform As OSDetails In GetWindows10Platforms()
            exprColl.Add(New RuleExpression(platform.UniqueID))
        Next

        Dim [osExpr] As New OperatingSystemExpression(ExpressionOperators.ExpressionOperator.NoneOf, [exprColl])
        Return New Rule(("Rule_" + Guid.NewGuid().ToString("D")), NoncomplianceSeverity.None, New Annotation("Operating System None of {Windows 10}", Nothing, Nothing, Nothing), [osExpr])
    End Function

    ''' <summary>
    ''' This returns at most one code, chosen by a case-insensitive prefix match on both
    ''' manufacturer and title, and both matches use SoftReboot. A null Manufacturer or Title throws
    ''' inside the Try and yields an empty list.
    ''' </summary>
    Private Function GetVelverenDefinedExitCodes(smsApp As SmsApplication) As List(Of ExitCode)
        Dim exitCodes = New List(Of ExitCode)()
        Dim manufacturer = smsApp.Manufacturer
        Dim name = smsApp.Title

        Try
            If manufacturer.ToLower().StartsWith("adobe systems") AndAlso name.ToLower().StartsWith("adobe digital editions") Then
                exitCodes.Add(New ExitCode With {
                        .Class = ExitCodeClass.SoftReboot,
                        .Code = 1223,
                        .Description = "VELVEREN Defined"
                    })
            ElseIf manufacturer.ToLower().StartsWith("evernote") AndAlso name.ToLower().StartsWith("evernote") Then
                exitCodes.Add(New ExitCode With {
                        .Class = ExitCodeClass.SoftReboot,
                        .Code = -1073741819,
                        .Description = "VELVEREN Defined"
                    })
            End If
        Catch
        End Try

        Return exitCodes
    End Function

    ''' <summary>
    ''' When codes repeat, the first entry wins, so codes 0, 3010, 0 produce two exit codes. Every
    ''' entry must carry a Code, because reading Value on an empty nullable throws. The description
    ''' depends on IsCustomerDefined.
    ''' </summary>
    Private Function GetCustomerDefinedExitCodes(smsApp As SmsApplication) As List(Of ExitCode)
        Dim exitCodes As New List(Of ExitCode)
        If smsApp.ReturnCodes IsNot Nothing AndAlso smsApp.ReturnCodes.Any() Then
            For Each rcEntry As ReturnCodeEntry In smsApp.ReturnCodes
                If Not exitCodes.Any(Function(item) item.Code = rcEntry.Code) Then
                    exitCodes.Add(New ExitCode With {
                            .Class = ResolveExitCodeClass(rcEntry.Type),
                            .Code = rcEntry.Code.Value,
                            .Description = $"{If(rcEntry.IsCustomerDefined, "Customer", "RallaTix")} defined"
                        })
                End If
            Next
        End If
        Return exitCodes
    End Function

    ''' <summary>
    ''' Retry maps to FastRetry. Failed and any unlisted type both map to Failure.
    ''' </summary>
    Private Function ResolveExitCodeClass(returnCodyType As ReturnCodeType) As ExitCodeClass
        Select Case returnCodyType
            Case ReturnCodeType.Success
                Return ExitCodeClass.Success
            Case ReturnCodeType.SoftReboot
                Return ExitCodeClass.SoftReboot
            Case ReturnCodeType.HardReboot
                Return ExitCodeClass.HardReboot
            Case ReturnCodeType.Retry
                Return ExitCodeClass.FastRetry
            Case ReturnCodeType.Failed
                Return ExitCodeClass.Failure
            Case Else
                Return ExitCodeClass.Failure
        End Select
    End Function

    ''' <summary>
    ''' Credentials are used only when both Username and Password are non-empty; otherwise the
    ''' connection uses the current identity. The log records the provider machine that answered,
    ''' which can differ from ServerName. Each call opens a new connection.
    ''' </summary>
    Private Function GetConnectionManager() As WqlConnectionManager
        Dim _connectionMgr = New WqlConnectionManager()

        If Not String.IsNullOrEmpty(Username) AndAlso Not String.IsNullOrEmpty(Password) Then
            _connectionMgr.Connect(ServerName, Username, Password)
        Else
            _connectionMgr.Connect(ServerName)
        End If

        Logger.Write($"WqlConnection requested from {ServerName} and SmsProvider {_connectionMgr.NamedValueDictionary("ProviderMachineName")} was returned", Logger.Severity.Debug)
        Return _connectionMgr
    End Function

    ''' <summary>
    ''' ReleaseDate is today's date in the current culture's short format. A URL that cannot be
    ''' parsed is silently left unset.
    ''' </summary>
    Private Function GetDisplayInfo(ByRef smsApp As SmsApplication) As AppDisplayInfo
        Dim appDisplay = New AppDisplayInfo With {
            .Description = smsApp.Description,
            .Title = If(String.IsNullOrEmpty(smsApp.CustomLocalizedName), RemoveVersionFromTitle(smsApp.Title, smsApp.Version), smsApp.CustomLocalizedName),
            .ReleaseDate = DateTime.Now.ToShortDateString(),
            .Version = smsApp.Version,
            .Publisher = smsApp.Manufacturer
        }
        With appDisplay
            If Not String.IsNullOrEmpty(smsApp.PrivacyUrl) Then
                Try
                    .PrivacyUrl = New Uri(smsApp.PrivacyUrl)
                Catch
                End Try
            End If

            If Not String.IsNullOrEmpty(smsApp.Keywords) Then
                Try
                    ' Keywords are separated by pipes, and empty pieces are dropped, so "a||b"
                    ' adds the tags "a" and "b".
                    For Each keyword As String In smsApp.Keywords.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
                        .Tags.Add(keyword)
                    Next
                Catch
                End Try
            End If

            If Not String.IsNullOrEmpty(smsApp.Documentation) Then
                Try
                    .InfoUrl = New Uri(smsApp.Documentation)
                Catch
                End Try
            End If

            If smsApp.Icon IsNot Nothing Then
                ' The icon is cast through System.Drawing.Image, so smsApp.Icon must be
                ' convertible to that type first.
                .Icon = CType(CType(smsApp.Icon, System.Drawing.Image), Microsoft.ConfigurationManagement.ApplicationManagement.Icon)
            End If

            If smsApp.UserCategories IsNot Nothing AndAlso smsApp.UserCategories.Count > 0 Then
                .UserCategories = smsApp.UserCategories
            End If

            .Language = smsApp.Language
        End With

        Return appDisplay
    End Function

    ''' <summary>
    ''' Every occurrence of the version is removed, double spaces are collapsed once, and trailing
    ''' spaces are trimmed. For example, "Tool 2.1 Pro" with version "2.1" gives "Tool  Pro", then
    ''' "Tool Pro". Leading spaces are kept.
    ''' </summary>
    Public Shared Function RemoveVersionFromTitle(ByRef title As String, ByRef version As String) As String
        If String.IsNullOrEmpty(version) Then Return title
        Return title.Replace(version, String.Empty).Replace("  ", " ").TrimEnd(" "c)
    End Function

    ''' <summary>
    ''' Entries are separated by pipes and are not trimmed, so "a.exe| b.exe" yields " b.exe". A
    ''' null or empty input returns an empty list.
    ''' </summary>
    Private Function GetProcessToKill(processes As String) As List(Of String)
        Dim processesToKill = New List(Of String)

        Try
            If Not String.IsNullOrEmpty(processes) Then
                processesToKill = processes.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries).ToList()
            End If
        Catch
        End Try

        Return processesToKill
    End Function

    ''' <summary>
    ''' The site version comes from the shared ConnectionManager. It must be in a form the Version
    ''' constructor accepts, such as "5.0.9000.1000", or the constructor throws.
    ''' </summary>
    Private Function GetSccmServerVersion() As Version
        Logger.Write($"{My.Resources.Resources.Debug_GetServerVersion} {SiteCode}", Logger.Severity.Debug)
        Dim siteVersion As Object = ConnectionManager.NamedValueDictionary("ConnectedSiteVersion")
        Logger.Write($"{My.Resources.Resources.Info_SccmVersion}{siteVersion}")
        Dim incomingVersion As New Version(CStr(siteVersion))
        Return incomingVersion
    End Function

    ''' <summary>
    ''' The SupportID value is read from the same connection dictionary as the site version.
    ''' </summary>
    Private Function GetConfigMgrSupportId() As String
        Return CStr(ConnectionManager.NamedValueDictionary("SupportID"))
    End Function
End Class
