' Holds one product's packaging and deployment settings and decides how settings arriving from
' elsewhere are merged into its RightClickOptions. ShouldBeIgnored filters the product against a
' requested capability before any work is done. CopyAvailableRightClickOptions copies a source
' options object but drops values the product cannot use, such as logging without SupportsLogging,
' script switches without IsScriptRunnerAllowed, or transforms for EXE installers. Partway
' through, it hands off to ResolveUserExperience, which uses three private resolvers to reconcile
' install behavior, logon requirement and user interaction with the product's own
' InstallationBehavior. CopyCustomOptions copies raw values from another Product without that
' filtering, and InferArchitecture derives an architecture from free text.
Imports System.Globalization
Imports PelbeFen.Enums

Public Class Product
    ''' <summary>
    ''' CopyAvailableRightClickOptions blanks TransformFile and CabTransformFile only for EXE, so
    ''' MSI, MSP and the default Unknown all keep the source transforms.
    ''' </summary>
    Public Enum InstallerTypeOptions
        <ComponentModel.Description("EXE installer")>
        EXE
        <ComponentModel.Description("MSI installer")>
        MSI
        <ComponentModel.Description("MSP installer")>
        MSP
        <ComponentModel.Description("Unknown installer")>
        Unknown
    End Enum
    ''' <summary>
    ''' InferArchitecture returns these values, with Unspecified as both the property default and
    ''' its fallback when nothing matches or the text cannot be read.
    ''' </summary>
    Public Enum RequirementArchitecture
        <ComponentModel.Description("Unspecified architecture")>
        Unspecified
        <ComponentModel.Description("64bit OS architecture")>
        x64
        <ComponentModel.Description("32bit OS architecture")>
        x86
    End Enum
    ''' <summary>
    ''' The values combine bitwise: UpdateAndInstall is Update Or Install (1 Or 2 = 3), so a product
    ''' with it passes the capability test in ShouldBeIgnored for either single target and for the
    ''' combined one.
    ''' </summary>
    <Flags()>
    Public Enum Capabilities
        Update = 1
        Install = 2
        UpdateAndInstall = 3
    End Enum
    Public Enum SQLSearchTargets
        Target32Bit
        Target64Bit
        TargetDefault
    End Enum

    ''' <summary>
    ''' The ByRef parameters are only read, so the caller's variables are not changed. The
    ''' collection initializer has already run by the time the body executes, so the product always
    ''' starts with one "en" DisplayInfo entry.
    ''' </summary>
    Sub New(ByRef name As String, ByRef includeRule As String, ByRef excludeRule As String)
        Me.Name = name
        Me.IncludeRule = includeRule
        Me.ExcludeRule = excludeRule
        Me.DisplayInfoCollection.Add(New DisplayInfo("en"))
    End Sub

#Region "Properties"

    ''' <summary>
    ''' With the Update-only default, ShouldBeIgnored rejects an Install or UpdateAndInstall target
    ''' until Capability is widened.
    ''' </summary>
    Public Property Capability As Capabilities = Capabilities.Update
    Public Property DisplayInfoCollection As List(Of DisplayInfo) = New List(Of DisplayInfo)
    Public Property Enabled As Boolean = False
    ''' <summary>
    ''' When True, ShouldBeIgnored returns True whenever the caller passes acceptIntuneInstallOnly,
    ''' before capability is even checked.
    ''' </summary>
    Public Property ExcludeIntuneUpdates As Boolean = False
    Public Property ExcludeRule As String
    Public Property IncludeRule As String
    Public Property InstallerType As InstallerTypeOptions = InstallerTypeOptions.Unknown
    ''' <summary>
    ''' When False, ShouldBeIgnored rejects every target other than Update.
    ''' CopyAvailableRightClickOptions also blanks AdditionalArg and forces the kill, skip,
    ''' delete-shortcut and disable-self-updater flags to False.
    ''' </summary>
    Public Property IsScriptRunnerAllowed As Boolean = True
    Public Property IsRecommendedPreScriptAccepted As Boolean = True
    Public Property IsRecommendedPostScriptAccepted As Boolean = True
    ''' <summary>
    ''' Must be non-empty for CopyAvailableRightClickOptions to keep IsKillSwitchEnabled;
    ''' SkipProcessList and ShortcutFileName gate the skip and delete-shortcut flags the same way.
    ''' </summary>
    Public Property KillProcessList As String = String.Empty
    Public Property LoggingSwitch As String = String.Empty
    Public Property Name As String
    Public Property PackagesOnly As Boolean = False
    Public Property RequiresManualDownload As Boolean = False
    Public Property RecommendedPreScriptPath As String = String.Empty
    Public Property RecommendedPreScriptDescription As String = String.Empty
    Public Property RecommendedPreScriptArgument As String = String.Empty
    Public Property RecommendedPreScriptSkipOnBadExit As Boolean = True
    Public Property RecommendedPostScriptPath As String = String.Empty
    Public Property RecommendedPostScriptDescription As String = String.Empty
    Public Property RecommendedPostScriptArgument As String = String.Empty
    Public Property RequiredPreScriptPath As String = String.Empty
    Public Property RequiredPreScriptDescription As String = String.Empty
    Public Property RequiredPreScriptArgument As String = String.Empty
    Public Property RequiredPreScriptSkipOnBadExit As Boolean = True
    Public Property RequiredPostScriptPath As String = String.Empty
    Public Property RequiredPostScriptDescription As String = String.Empty
    Public Property RequiredPostScriptArgument As String = String.Empty
    Public Property RequirementOSArchitecture As RequirementArchitecture = RequirementArchitecture.Unspecified
    Public Property RightClickOptions As New RightClickOptions
    ''' <summary>
    ''' Read-only, so callers fill this list rather than replace it. An empty list forces
    ''' IsDisableSelfUpdaterEnabled to False during CopyAvailableRightClickOptions.
    ''' </summary>
    Public ReadOnly Property SelfUpdaterActions As New List(Of SelfUpdaterAction)
    Public Property ShortcutFileName As String = String.Empty
    Public Property SilentUninstallArgument As String = String.Empty
    Public Property SkipProcessList As String = String.Empty
    Public Property SkipRegistryKeyValidation As Boolean = False
    Public Property SqlSearchExclude As String = String.Empty
    Public Property SqlSearchInclude As String = String.Empty
    Public Property SqlSearchTarget As SQLSearchTargets = SQLSearchTargets.TargetDefault
    Public Property SqlSearchVersionInclude As String = "%"
    ''' <summary>
    ''' False by default, which makes CopyAvailableRightClickOptions clear both logging folders and
    ''' force IsLoggingEnabled, PrefixInstallLog and VerboseLogging to False.
    ''' </summary>
    Public Property SupportsLogging As Boolean = False
    ''' <summary>
    ''' Read by all three user-experience resolvers as the product's own allowed behavior, with Any
    ''' accepting both User and System.
    ''' </summary>
    Public Property InstallationBehavior As InstallationBehavior = InstallationBehavior.System
    Public Property UseUninstallString As Boolean = False
    Public Property VendorName As String = String.Empty

#End Region

    ''' <summary>
    ''' The checks run in order and the first that applies wins, so a product excluded by the first
    ''' test is ignored whatever its capabilities.
    ''' </summary>
    Public Function ShouldBeIgnored(targetCapability As Capabilities, acceptIntuneInstallOnly As Boolean) As Boolean
        If acceptIntuneInstallOnly AndAlso ExcludeIntuneUpdates Then
            Return True
        End If
        ' Any target other than plain Update counts here, including UpdateAndInstall, because the
        ' comparison is equality and not a bit test.
        If Not IsScriptRunnerAllowed AndAlso targetCapability <> Capabilities.Update Then
            Return True
        End If
        ' The product must have every bit of the target. For example, Capability 1 with target 2
        ' gives 1 And 2 = 0, which is not 2, so it is ignored. Capability 3 with target 2 gives 2,
        ' so it is kept.
        Return Not ((Capability And targetCapability) = targetCapability)
    End Function

#Region "User experience copy"

    ''' <summary>
    ''' The source setting wins when it matches this product's own behavior or the product has Any.
    ''' Otherwise the current AppInstallBehavior is returned, so the caller's assignment leaves it
    ''' unchanged.
    ''' </summary>
    Private Function ResolveInstallationBehavior(sourceSetting As InstallationBehavior) As InstallationBehavior
        ' The Case Else branch handles Any and every other value, and only a product that is
        ' itself Any takes it over.
        Select Case sourceSetting
            Case InstallationBehavior.User
                If Me.InstallationBehavior = InstallationBehavior.User OrElse Me.InstallationBehavior = InstallationBehavior.Any Then
                    Return InstallationBehavior.User
                Else
                    Return Me.RightClickOptions.AppInstallBehavior
                End If
            Case InstallationBehavior.System
                If Me.InstallationBehavior = InstallationBehavior.System OrElse Me.InstallationBehavior = InstallationBehavior.Any Then
                    Return InstallationBehavior.System
                Else
                    Return Me.RightClickOptions.AppInstallBehavior
                End If
            Case Else
                If Me.InstallationBehavior = InstallationBehavior.Any Then
                    Return InstallationBehavior.Any
                Else
                    Return Me.RightClickOptions.AppInstallBehavior
                End If
        End Select
    End Function

    ''' <summary>
    ''' Only an OnlyLoggedOn source requirement can be replaced, and only by the product's current
    ''' value. That happens when the source behavior is User and the product's own behavior is
    ''' neither User nor Any. Any explicit source value passes through.
    ''' </summary>
    Private Function ResolveLogonRequirement(sourceLogonRequirement As LogonRequirement,
                                             sourceInstallBehavior As InstallationBehavior) As LogonRequirement
        Select Case sourceLogonRequirement
            Case LogonRequirement.OnlyLoggedOn
                ' For example, a System-only product given OnlyLoggedOn with User behavior keeps
                ' its current ConfigMgrAppLogonRequirement. The same source given to an Any
                ' product keeps OnlyLoggedOn.
                If Not (Me.InstallationBehavior = InstallationBehavior.User OrElse
                    Me.InstallationBehavior = InstallationBehavior.Any) AndAlso
                   sourceInstallBehavior = InstallationBehavior.User Then
                    Return Me.RightClickOptions.ConfigMgrAppLogonRequirement
                End If
                Return sourceLogonRequirement
            Case Else
                Return sourceLogonRequirement
        End Select
    End Function

    ''' <summary>
    ''' A product whose own behavior is User turns a disallowing source into True, and an allowing
    ''' source with a non-User behavior into False. An allowing source with User behavior stays True
    ''' when the product is User or Any. In all other allowing cases the product's current
    ''' interaction setting is kept; a disallowing source otherwise stays False.
    ''' </summary>
    Private Function ResolveUserInteraction(sourceUserInteraction As Boolean,
                                            sourceInstallBehavior As InstallationBehavior) As Boolean
        If sourceUserInteraction Then
            Select Case sourceInstallBehavior
                Case InstallationBehavior.User
                    ' The behavior tested here is the source's AppInstallBehavior, not the
                    ' product's resolved one, so the result does not depend on whether install
                    ' behavior was inherited.
                    If Me.InstallationBehavior = InstallationBehavior.User OrElse
                       Me.InstallationBehavior = InstallationBehavior.Any Then
                        Return sourceUserInteraction
                    End If
                    Return Me.RightClickOptions.ConfigMgrAllowUserInteraction
                Case Else
                    ' Example: a User-only product receiving an allowing source with System
                    ' behavior returns False, while an Any product in the same case keeps its
                    ' current setting.
                    If Me.InstallationBehavior = InstallationBehavior.User Then Return False
                    Return Me.RightClickOptions.ConfigMgrAllowUserInteraction
            End Select
        ElseIf Me.InstallationBehavior = InstallationBehavior.User Then
            Return True
        End If
        Return sourceUserInteraction
    End Function

    ''' <summary>
    ''' Each Inherit flag is independent, so any subset of the settings can be taken over.
    ''' Visibility, restart behavior and both runtimes are copied as-is, and the other three go
    ''' through resolvers. The resolvers read the product's current values before overwriting them,
    ''' so the order of these blocks does not change the outcome.
    ''' </summary>
    Public Sub ResolveUserExperience(sourceOptions As RightClickOptions)
        If sourceOptions.InheritInstallationBehavior Then
            Me.RightClickOptions.AppInstallBehavior = Me.ResolveInstallationBehavior(
                sourceOptions.AppInstallBehavior)
        End If
        If (sourceOptions.InheritLogonRequirement) Then
            ' The source's own AppInstallBehavior is passed, even when InheritInstallationBehavior
            ' is False and the product's behavior was left alone.
            Me.RightClickOptions.ConfigMgrAppLogonRequirement =
             Me.ResolveLogonRequirement(sourceOptions.ConfigMgrAppLogonRequirement, sourceOptions.AppInstallBehavior)
        End If
        If (sourceOptions.InheritProgramVisibility) Then
            Me.RightClickOptions.ConfigMgrAppProgramVisibility = sourceOptions.ConfigMgrAppProgramVisibility
        End If
        If (sourceOptions.InheritUserInteraction) Then
            Me.RightClickOptions.ConfigMgrAllowUserInteraction =
                Me.ResolveUserInteraction(sourceOptions.ConfigMgrAllowUserInteraction,
                                             sourceOptions.AppInstallBehavior)
        End If
        If (sourceOptions.InheritRestartBehavior) Then
            Me.RightClickOptions.ConfigMgrAppRestartBehavior = sourceOptions.ConfigMgrAppRestartBehavior
        End If
        If (sourceOptions.InheritEstimatedRuntime) Then
            Me.RightClickOptions.EstimatedRuntime = sourceOptions.EstimatedRuntime
        End If
        If (sourceOptions.InheritMaxRuntime) Then Me.RightClickOptions.MaxRuntime = sourceOptions.MaxRuntime
    End Sub

#End Region

    ''' <summary>
    ''' ByRef is never used to reassign the source. IIf evaluates both branches before choosing, so
    ''' each source member is read whether or not it is used, and the Object result is converted
    ''' implicitly to String.
    ''' </summary>
    Public Sub CopyAvailableRightClickOptions(ByRef source As RightClickOptions)
        Me.RightClickOptions.AbortOnPreScriptFail = source.AbortOnPreScriptFail
        Me.RightClickOptions.Add32BitRequirement = source.Add32BitRequirement
        Me.RightClickOptions.AdditionalArg = IIf(Me.IsScriptRunnerAllowed, source.AdditionalArg, String.Empty)
        ' Clearing before AddRange replaces the list contents instead of appending, so repeated
        ' copies do not accumulate entries. Afterwards both lists hold the same item references
        ' while remaining separate list objects.
        Me.RightClickOptions.AdditionalFiles.Clear()
        Me.RightClickOptions.AdditionalFiles.AddRange(source.AdditionalFiles)
        Me.RightClickOptions.AdditionalFolders.Clear()
        Me.RightClickOptions.AdditionalFolders.AddRange(source.AdditionalFolders)
        Me.RightClickOptions.CabTransformFile = IIf(Me.InstallerType <> InstallerTypeOptions.EXE, source.CabTransformFile,
                                                    String.Empty)
        Me.RightClickOptions.CustomName = source.CustomName
        Me.RightClickOptions.EnableInstallBehavior = source.EnableInstallBehavior
        Me.RightClickOptions.EstimatedRuntime = source.EstimatedRuntime
        Me.RightClickOptions.FailedInstallLogFolder = IIf(Me.SupportsLogging, source.FailedInstallLogFolder,
                                                          String.Empty)
        Me.RightClickOptions.IntuneAssignments.Items.Clear()
        Me.RightClickOptions.IntuneAssignments.Items.AddRange(source.IntuneAssignments.Items)
        Me.RightClickOptions.IntuneCategoryIDs.Clear()
        Me.RightClickOptions.IntuneCategoryIDs.AddRange(source.IntuneCategoryIDs)
        Me.RightClickOptions.IntuneAppEspIDs.Clear()
        Me.RightClickOptions.IntuneAppEspIDs.AddRange(source.IntuneAppEspIDs)
        ' All three conditions must hold: the source enables it, scripts are allowed, and the
        ' product actually has a shortcut name to act on.
        Me.RightClickOptions.IsDeleteShortCutEnabled = source.IsDeleteShortCutEnabled AndAlso Me.IsScriptRunnerAllowed _
                                                       AndAlso Not String.IsNullOrEmpty(Me.ShortcutFileName)
        ' Disabling the self-updater only makes sense when the product defines at least one
        ' SelfUpdaterAction.
        Me.RightClickOptions.IsDisableSelfUpdaterEnabled = source.IsDisableSelfUpdaterEnabled _
                                                           AndAlso Me.IsScriptRunnerAllowed _
                                                           AndAlso Me.SelfUpdaterActions.Count > 0
        Me.RightClickOptions.IsFeatured = source.IsFeatured
        Me.RightClickOptions.IsKillSwitchEnabled = source.IsKillSwitchEnabled AndAlso Me.IsScriptRunnerAllowed _
                                                   AndAlso Not String.IsNullOrEmpty(Me.KillProcessList)
        Me.RightClickOptions.IsLoggingEnabled = source.IsLoggingEnabled AndAlso Me.SupportsLogging
        Me.RightClickOptions.IsSkipSwitchEnabled = source.IsSkipSwitchEnabled AndAlso Me.IsScriptRunnerAllowed _
                                                   AndAlso Not String.IsNullOrEmpty(Me.SkipProcessList)
        Me.RightClickOptions.LoggingFolder = IIf(Me.SupportsLogging, source.LoggingFolder, String.Empty)
        Me.RightClickOptions.MaxRuntime = source.MaxRuntime
        Me.RightClickOptions.MetaData = source.MetaData
        ' EstimatedRuntime and MaxRuntime already hold the source values by this point, so in
        ' practice the Inherit flags here decide only behavior, logon, visibility, interaction and
        ' restart settings.
        ResolveUserExperience(source)
        Me.RightClickOptions.PostCommand = source.PostCommand
        Me.RightClickOptions.PostCommandArgument = source.PostCommandArgument
        Me.RightClickOptions.PreCommand = source.PreCommand
        Me.RightClickOptions.PreCommandArgument = source.PreCommandArgument
        Me.RightClickOptions.PrefixInstallLog = source.PrefixInstallLog AndAlso Me.SupportsLogging
        ' This reads the MetaData value assigned a few lines above, so it must stay after that
        ' assignment. Whenever metadata is on, republishing is cleared.
        Me.RightClickOptions.RepublishUpdate = source.RepublishUpdate AndAlso Not Me.RightClickOptions.MetaData
        Me.RightClickOptions.RunPreScriptBeforeSkipOrKill = source.RunPreScriptBeforeSkipOrKill
        Me.RightClickOptions.SccmAppUpdateMode = source.SccmAppUpdateMode
        Me.RightClickOptions.SccmFolder = source.SccmFolder
        Me.RightClickOptions.SupersedesOriginalUpdate = source.SupersedesOriginalUpdate
        Me.RightClickOptions.TransformFile = IIf(Me.InstallerType <> InstallerTypeOptions.EXE, source.TransformFile,
                                                 String.Empty)
        Me.RightClickOptions.VerboseLogging = source.VerboseLogging AndAlso Me.SupportsLogging
    End Sub

    ''' <summary>
    ''' Unlike CopyAvailableRightClickOptions, nothing is gated on SupportsLogging,
    ''' IsScriptRunnerAllowed or InstallerType. Product-level script paths, descriptions, arguments
    ''' and LoggingSwitch are copied as well. Any exception, such as a Nothing source, is swallowed,
    ''' and assignments made before the failing one stay in place, so the product can end up partly
    ''' copied.
    ''' </summary>
    Public Sub CopyCustomOptions(source As Product)
        Try
            Me.RightClickOptions.Add32BitRequirement = source.RightClickOptions.Add32BitRequirement
            Me.RightClickOptions.IsKillSwitchEnabled = source.RightClickOptions.IsKillSwitchEnabled
            Me.RightClickOptions.IsSkipSwitchEnabled = source.RightClickOptions.IsSkipSwitchEnabled
            Me.RightClickOptions.PreCommand = source.RightClickOptions.PreCommand
            Me.RightClickOptions.PreCommandArgument = source.RightClickOptions.PreCommandArgument
            Me.RightClickOptions.AbortOnPreScriptFail = source.RightClickOptions.AbortOnPreScriptFail
            Me.RightClickOptions.PostCommand = source.RightClickOptions.PostCommand
            Me.RightClickOptions.PostCommandArgument = source.RightClickOptions.PostCommandArgument
            Me.RightClickOptions.IsDeleteShortCutEnabled = source.RightClickOptions.IsDeleteShortCutEnabled
            Me.RightClickOptions.IsDisableSelfUpdaterEnabled = source.RightClickOptions.IsDisableSelfUpdaterEnabled
            Me.RightClickOptions.IsLoggingEnabled = source.RightClickOptions.IsLoggingEnabled
            Me.RightClickOptions.VerboseLogging = source.RightClickOptions.VerboseLogging
            Me.RightClickOptions.LoggingFolder = source.RightClickOptions.LoggingFolder
            Me.LoggingSwitch = source.LoggingSwitch
            Me.RightClickOptions.FailedInstallLogFolder = source.RightClickOptions.FailedInstallLogFolder
            Me.RightClickOptions.AdditionalArg = source.RightClickOptions.AdditionalArg
            Me.RecommendedPreScriptPath = source.RecommendedPreScriptPath
            Me.RecommendedPreScriptDescription = source.RecommendedPreScriptDescription
            Me.RecommendedPreScriptArgument = source.RecommendedPreScriptArgument
            Me.RecommendedPreScriptSkipOnBadExit = source.RecommendedPreScriptSkipOnBadExit
            Me.IsRecommendedPreScriptAccepted = source.IsRecommendedPreScriptAccepted
            Me.RecommendedPostScriptPath = source.RecommendedPostScriptPath
            Me.RecommendedPostScriptDescription = source.RecommendedPostScriptDescription
            Me.RecommendedPostScriptArgument = source.RecommendedPostScriptArgument
            Me.IsRecommendedPostScriptAccepted = source.IsRecommendedPostScriptAccepted
            Me.RequiredPreScriptPath = source.RequiredPreScriptPath
            Me.RequiredPreScriptDescription = source.RequiredPreScriptDescription
            Me.RequiredPreScriptArgument = source.RequiredPreScriptArgument
            Me.RequiredPreScriptSkipOnBadExit = source.RequiredPreScriptSkipOnBadExit
            Me.RequiredPostScriptPath = source.RequiredPostScriptPath
            Me.RequiredPostScriptDescription = source.RequiredPostScriptDescription
            Me.RequiredPostScriptArgument = source.RequiredPostScriptArgument
            Me.RightClickOptions.TransformFile = source.RightClickOptions.TransformFile
            Me.RightClickOptions.CabTransformFile = source.RightClickOptions.CabTransformFile
            Me.RightClickOptions.PrefixInstallLog = source.RightClickOptions.PrefixInstallLog
            ' Clear then AddRange replaces rather than appends, as in
            ' CopyAvailableRightClickOptions. IntuneAssignments and IntuneAppEspIDs are not
            ' touched by this method.
            Me.RightClickOptions.AdditionalFiles.Clear()
            Me.RightClickOptions.AdditionalFiles.AddRange(source.RightClickOptions.AdditionalFiles)
            Me.RightClickOptions.AdditionalFolders.Clear()
            Me.RightClickOptions.AdditionalFolders.AddRange(source.RightClickOptions.AdditionalFolders)
            Me.RightClickOptions.ExcludedFromAutoEnroll = source.RightClickOptions.ExcludedFromAutoEnroll
            Me.RightClickOptions.IntuneCategoryIDs.Clear()
            Me.RightClickOptions.IntuneCategoryIDs.AddRange(source.RightClickOptions.IntuneCategoryIDs)
        Catch
            'Nothing to do here.
        End Try
    End Sub

    ''' <summary>
    ''' The abortOnFailure value is stored directly into RecommendedPreScriptSkipOnBadExit. Neither
    ''' ByRef argument is written back.
    ''' </summary>
    Public Sub ManageRecommendedPrescript(ByRef isEnabled As Boolean, ByRef abortOnFailure As Boolean)
        Me.IsRecommendedPreScriptAccepted = isEnabled
        Me.RecommendedPreScriptSkipOnBadExit = abortOnFailure
    End Sub

    Public Sub ManageRecommendedPostscript(ByRef isEnabled As Boolean)
        Me.IsRecommendedPostScriptAccepted = isEnabled
    End Sub

    ''' <summary>
    ''' Only the SkipOnBadExit flag changes here, because the required pre-script has no accepted
    ''' flag to toggle.
    ''' </summary>
    Public Sub ManageRequiredPrescript(ByRef abortOnFailure As Boolean)
        Me.RequiredPreScriptSkipOnBadExit = abortOnFailure
    End Sub

    ''' <summary>
    ''' The x64 patterns are tested first, so text containing both "x64" and "x86" yields x64. A
    ''' Nothing text makes ToLower throw, which the Catch turns into Unspecified.
    ''' </summary>
    Public Shared Function InferArchitecture(text As String) As RequirementArchitecture
        Try
            ' The invariant lower-casing makes matching case-insensitive regardless of the current
            ' culture. For example, "Setup 64-Bit.msi" becomes "setup 64-bit.msi", which contains
            ' "64-bit" and returns x64.
            Dim searchText As String = text.ToLower(CultureInfo.InvariantCulture)
            If searchText.Contains("x64") _
                OrElse searchText.Contains("64bit") _
                OrElse searchText.Contains("64 bit") _
                OrElse searchText.Contains("64-bit") Then
                Return RequirementArchitecture.x64
            ElseIf searchText.Contains("x86") _
                OrElse searchText.Contains("32bit") _
                OrElse searchText.Contains("32 bit") _
                OrElse searchText.Contains("32-bit") Then
                Return RequirementArchitecture.x86
            End If
        Catch
            Return RequirementArchitecture.Unspecified
        End Try
        ' Reached when no pattern matched. For example, "Win32 setup" contains none of the 32-bit
        ' patterns and yields Unspecified.
        Return RequirementArchitecture.Unspecified
    End Function

    ''' <summary>
    ''' For example, Name "Tool" with VendorName "Acme" gives "Tool from Acme", and a blank
    ''' VendorName gives just "Tool". A blank or whitespace Name falls back to Object.ToString,
    ''' which is the type name.
    ''' </summary>
    Public Overrides Function ToString() As String
        If String.IsNullOrWhiteSpace(Me.Name) Then Return MyBase.ToString
        Return String.Format("{0}{1}", Me.Name,
                             If(Not String.IsNullOrWhiteSpace(Me.VendorName),
                                String.Format(" from {0}", Me.VendorName), String.Empty))
    End Function

End Class
