Imports CyraTia

Public Class Product
    ''' <summary>
    ''' Unknown is the default InstallerType. In the option copy it counts as non-EXE.
    ''' </summary>
    Public Enum InstallerTypeOptions
        EXE
        MSI
        MSP
        Unknown
    End Enum

    <Flags()>
    Public Enum Capabilities
        Update = 1
        Install = 2
        ''' <summary>
        ''' UpdateAndInstall is 1 Or 2 = 3. Test single flags with And or HasFlag, because an
        ''' equality test against Update misses this value.
        ''' </summary>
        UpdateAndInstall = Update Or Install
    End Enum

    Public Enum SQLSearchTargets
        Target32Bit
        Target64Bit
        TargetDefault
    End Enum

    ''' <summary>
    ''' The arguments are passed ByRef but only read. Assigning the backing fields skips any
    ''' logic a property setter might later get.
    ''' </summary>
    Public Sub New(ByRef name As String, ByRef includeRule As String, ByRef excludeRule As String)
        Me._Name = name
        Me._IncludeRule = includeRule
        Me._ExcludeRule = excludeRule
        ' Property initializers run before the constructor body, so DisplayInfoCollection
        ' already exists here. Every new product starts with one "en" entry.
        _DisplayInfoCollection.Add(New DisplayInfo("en"))
    End Sub


    ''' <summary>
    ''' Gets or sets the capability.
    ''' </summary>
    ''' <value>
    ''' The capability.
    ''' </value>
    Property Capability As Capabilities = Capabilities.Update

    ''' <summary>
    ''' Gets or sets the product details.
    ''' </summary>
    ''' <value>
    ''' The display information collection.
    ''' </value>
    Property DisplayInfoCollection As List(Of DisplayInfo) = New List(Of DisplayInfo)
    ''' <summary>
    ''' Gets or sets a value indicating whether this <see cref="Product" /> is enabled.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if enabled; otherwise, <c>false</c>.
    ''' </value>
    Property Enabled As Boolean = False

    ''' <summary>
    ''' Gets or sets the exclude rule.
    ''' </summary>
    ''' <value>
    ''' The exclude rule.
    ''' </value>
    Property ExcludeRule As String

    ''' <summary>
    ''' Gets or sets the include rule.
    ''' </summary>
    ''' <value>
    ''' The include rule.
    ''' </value>
    Property IncludeRule As String

    ''' <summary>
    ''' Gets or sets the type of the installer.
    ''' </summary>
    ''' <value>
    ''' The type of the installer.
    ''' </value>
    Property InstallerType As InstallerTypeOptions = InstallerTypeOptions.Unknown

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is ScriptRunner allowed.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is ScriptRunner allowed; otherwise, <c>false</c>.
    ''' </value>
    Property IsScriptRunnerAllowed As Boolean = True

    ''' <summary>
    ''' Defaults to True. ManageRecommendedPrescript and CopyCustomOptions change it.
    ''' </summary>
    Property IsRecommendedPreScriptAccepted As Boolean = True

    ''' <summary>
    ''' Defaults to True. ManageRecommendedPostscript and CopyCustomOptions change it.
    ''' </summary>
    Property IsRecommendedPostScriptAccepted As Boolean = True

    ''' <summary>
    ''' Gets or sets the kill process list.
    ''' </summary>
    ''' <value>
    ''' The kill process list.
    ''' </value>
    Property KillProcessList As String = String.Empty

    ''' <summary>
    ''' Gets or sets the logging switch.
    ''' </summary>
    ''' <value>
    ''' The logging switch.
    ''' </value>
    Property LoggingSwitch As String = String.Empty

    ''' <summary>
    ''' Gets or sets the name.
    ''' </summary>
    ''' <value>
    ''' The name.
    ''' </value>
    Property Name As String

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance is only packaged.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance is only packaged; otherwise, <c>false</c> install is run.
    ''' </value>
    Public Property PackagesOnly As Boolean = False

    ''' <summary>
    ''' Gets or sets a value indicating whether this instance requires manual download.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if this instance requires manual download; otherwise, <c>false</c>.
    ''' </value>
    Public Property RequiresManualDownload As Boolean = False

    ''' <summary>
    ''' Gets or sets the recommended pre script path.
    ''' </summary>
    ''' <value>
    ''' The recommended pre script path.
    ''' </value>
    Property RecommendedPreScriptPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the recommended pre script description.
    ''' </summary>
    ''' <value>
    ''' The recommended pre script description.
    ''' </value>
    Property RecommendedPreScriptDescription As String = String.Empty

    ''' <summary>
    ''' Gets or sets the recommended pre script argument.
    ''' </summary>
    ''' <value>
    ''' The recommended pre script argument.
    ''' </value>
    Property RecommendedPreScriptArgument As String = String.Empty

    ''' <summary>
    ''' Gets or sets a value indicating whether to skip recommended pre script on non 0 exit or not.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if skip recommended pre script on non 0; otherwise, <c>false</c>.
    ''' </value>
    Property RecommendedPreScriptSkipOnBadExit As Boolean = True

    ''' <summary>
    ''' Gets or sets the recommended post script path.
    ''' </summary>
    ''' <value>
    ''' The recommended post script path.
    ''' </value>
    Property RecommendedPostScriptPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the recommended post script description.
    ''' </summary>
    ''' <value>
    ''' The recommended post script description.
    ''' </value>
    Property RecommendedPostScriptDescription As String = String.Empty

    ''' <summary>
    ''' Gets or sets the recommended post script argument.
    ''' </summary>
    ''' <value>
    ''' The recommended post script argument.
    ''' </value>
    Property RecommendedPostScriptArgument As String = String.Empty

    ''' <summary>
    ''' Gets or sets the required pre script path.
    ''' </summary>
    ''' <value>
    ''' The required pre script path.
    ''' </value>
    Property RequiredPreScriptPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the required pre script description.
    ''' </summary>
    ''' <value>
    ''' The required pre script description.
    ''' </value>
    Property RequiredPreScriptDescription As String = String.Empty

    ''' <summary>
    ''' Gets or sets the required pre script argument.
    ''' </summary>
    ''' <value>
    ''' The required pre script argument.
    ''' </value>
    Property RequiredPreScriptArgument As String = String.Empty

    ''' <summary>
    ''' Gets or sets a value indicating whether to skip required pre script on non 0 exit or not.
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if skip required pre script on non 0 exit; otherwise, <c>false</c>.
    ''' </value>
    Property RequiredPreScriptSkipOnBadExit As Boolean = True


    ''' <summary>
    ''' Gets or sets the required post script path.
    ''' </summary>
    ''' <value>
    ''' The required post script path.
    ''' </value>
    Property RequiredPostScriptPath As String = String.Empty

    ''' <summary>
    ''' Gets or sets the required post script description.
    ''' </summary>
    ''' <value>
    ''' The required post script description.
    ''' </value>
    Property RequiredPostScriptDescription As String = String.Empty

    ''' <summary>
    ''' Gets or sets the required post script argument.
    ''' </summary>
    ''' <value>
    ''' The required post script argument.
    ''' </value>
    Property RequiredPostScriptArgument As String = String.Empty

    ''' <summary>
    ''' Gets or sets the right click options.
    ''' </summary>
    ''' <value>
    ''' The right click options.
    ''' </value>
    Property RightClickOptions As RightClickOptions = New RightClickOptions

    ''' <summary>
    ''' Gets the self updater actions.
    ''' </summary>
    ''' <value>
    ''' The self updater actions.
    ''' </value>
    ReadOnly Property SelfUpdaterActions As List(Of SelfUpdaterAction) = New List(Of SelfUpdaterAction)

    ''' <summary>
    ''' Gets or sets the shortcut file name.
    ''' </summary>
    ''' <value>
    ''' The shortcut file name.
    ''' </value>
    Property ShortcutFileName As String = String.Empty

    ''' <summary>
    ''' Gets or sets the silent uninstall argument.
    ''' </summary>
    ''' <value>
    ''' The silent uninstall argument.
    ''' </value>
    Property SilentUninstallArgument As String = String.Empty

    ''' <summary>
    ''' Gets or sets the skip process list.
    ''' </summary>
    ''' <value>
    ''' The skip process list.
    ''' </value>
    Property SkipProcessList As String = String.Empty

    ''' <summary>
    ''' Gets or sets the SQL search exclude.
    ''' </summary>
    ''' <value>
    ''' The SQL search exclude.
    ''' </value>
    Property SqlSearchExclude As String = String.Empty

    ''' <summary>
    ''' Gets or sets the SQL search include.
    ''' </summary>
    ''' <value>
    ''' The SQL search include.
    ''' </value>
    Property SqlSearchInclude As String = String.Empty

    ''' <summary>
    ''' Gets or sets the search target.
    ''' </summary>
    ''' <value>
    ''' The search target.
    ''' </value>
    Property SqlSearchTarget As SQLSearchTargets = SQLSearchTargets.TargetDefault

    ''' <summary>
    ''' Gets or sets the SQL search version include.
    ''' </summary>
    ''' <value>
    ''' The SQL search version include.
    ''' </value>
    Property SqlSearchVersionInclude As String = "%"

    ''' <summary>
    ''' Gets or sets a value indicating whether [support logging].
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if [support logging]; otherwise, <c>false</c>.
    ''' </value>
    Property SupportsLogging As Boolean = False

    ''' <summary>
    ''' Gets or sets a value indicating whether [use uninstall string].
    ''' </summary>
    ''' <value>
    ''' <c>true</c> if [use uninstall string]; otherwise, <c>false</c>.
    ''' </value>
    Property UseUninstallString As Boolean = False

    ''' <summary>
    ''' Gets or sets the ventor.
    ''' </summary>
    ''' <value>
    ''' The ventor.
    ''' </value>
    Property VendorName As String = String.Empty

    ''' <summary>
    ''' Copies the available right click options.
    ''' </summary>
    ''' <param name="source">The source.</param>
    Public Sub CopyAvailableRightClickOptions(ByRef source As RightClickOptions)

        ' Options this product cannot support are reset to empty or False instead of copied.
        ' The checks read this product's own settings (IsScriptRunnerAllowed, SupportsLogging,
        ' InstallerType, the process lists, ShortcutFileName, SelfUpdaterActions), never the
        ' source's. The remaining options are copied as they are.
        RightClickOptions.AbortOnPreScriptFail = source.AbortOnPreScriptFail

        ' IIf evaluates both branches, so the source value is always read. It is kept only
        ' when this product allows the script runner.
        RightClickOptions.AdditionalArg = CStr(IIf(IsScriptRunnerAllowed, source.AdditionalArg, String.Empty))

        ' Clear before AddRange replaces the whole list. Without Clear, entries would pile up
        ' on each copy.
        RightClickOptions.AdditionalFiles.Clear()
        RightClickOptions.AdditionalFiles.AddRange(source.AdditionalFiles)

        RightClickOptions.AdditionalFolders.Clear()
        RightClickOptions.AdditionalFolders.AddRange(source.AdditionalFolders)

        ' Transform files are kept for every type but EXE, including Unknown. An EXE product
        ' gets an empty string here and at 389.
        RightClickOptions.CabTransformFile = CStr(IIf(InstallerType <> InstallerTypeOptions.EXE, source.CabTransformFile, String.Empty))
        RightClickOptions.CustomName = source.CustomName
        RightClickOptions.EnableInstallBehavior = source.EnableInstallBehavior
        RightClickOptions.EstimatedRuntime = source.EstimatedRuntime

        ' With SupportsLogging False, the logging folders are cleared and every logging flag
        ' (375, 384, 390) is forced False.
        RightClickOptions.FailedInstallLogFolder = CStr(IIf(SupportsLogging, source.FailedInstallLogFolder, String.Empty))

        ' The assignment list is replaced, not merged. The items are added as the same
        ' references the source list holds.
        RightClickOptions.IntuneAssignments.Items.Clear()
        RightClickOptions.IntuneAssignments.Items.AddRange(source.IntuneAssignments.Items)
        ' Deleting a shortcut stays enabled only when scripts may run and this product has a
        ' shortcut file name. An empty ShortcutFileName forces False whatever the source says.
        RightClickOptions.IsDeleteShortCutEnabled = (source.IsDeleteShortCutEnabled AndAlso IsScriptRunnerAllowed AndAlso Not String.IsNullOrEmpty(ShortcutFileName))
        ' Disabling the self updater requires at least one SelfUpdaterAction on this product.
        ' With an empty list the option is always False.
        RightClickOptions.IsDisableSelfUpdaterEnabled = (source.IsDisableSelfUpdaterEnabled AndAlso IsScriptRunnerAllowed AndAlso SelfUpdaterActions.Count > 0)

        RightClickOptions.IsFeatured = source.IsFeatured
        ' The kill switch needs a non-empty KillProcessList on this product, and the skip
        ' switch below needs a non-empty SkipProcessList.
        RightClickOptions.IsKillSwitchEnabled = (source.IsKillSwitchEnabled AndAlso IsScriptRunnerAllowed AndAlso Not String.IsNullOrEmpty(KillProcessList))
        RightClickOptions.IsLoggingEnabled = (source.IsLoggingEnabled AndAlso SupportsLogging)
        RightClickOptions.IsSkipSwitchEnabled = (source.IsSkipSwitchEnabled AndAlso IsScriptRunnerAllowed AndAlso Not String.IsNullOrEmpty(SkipProcessList))
        RightClickOptions.LoggingFolder = CStr(IIf(SupportsLogging, source.LoggingFolder, String.Empty))
        RightClickOptions.MaxRuntime = source.MaxRuntime
        RightClickOptions.MetaData = source.MetaData
        RightClickOptions.PostCommand = source.PostCommand
        RightClickOptions.PostCommandArgument = source.PostCommandArgument
        RightClickOptions.PreCommand = source.PreCommand
        RightClickOptions.PreCommandArgument = source.PreCommandArgument
        RightClickOptions.PrefixInstallLog = (source.PrefixInstallLog AndAlso SupportsLogging)
        ' RepublishUpdate reads RightClickOptions.MetaData, which was copied from the source
        ' at 379, so MetaData must be set first. If the source has MetaData True,
        ' RepublishUpdate always ends up False.
        RightClickOptions.RepublishUpdate = source.RepublishUpdate AndAlso Not RightClickOptions.MetaData
        RightClickOptions.RunPreScriptBeforeSkipOrKill = source.RunPreScriptBeforeSkipOrKill
        RightClickOptions.SccmFolder = source.SccmFolder
        RightClickOptions.SupersedesOriginalUpdate = source.SupersedesOriginalUpdate
        RightClickOptions.TransformFile = CStr(IIf(InstallerType <> InstallerTypeOptions.EXE, source.TransformFile, String.Empty))
        RightClickOptions.VerboseLogging = (source.VerboseLogging AndAlso SupportsLogging)
    End Sub

    ''' <summary>
    ''' Copies the custom options.
    ''' </summary>
    ''' <param name="source">The source.</param>
    Public Sub CopyCustomOptions(ByVal source As Product)

        ' Any exception is swallowed. Assignments made before the failure stay, so a failure
        ' can leave a partial copy. A source of Nothing fails on the first read and changes
        ' nothing.
        Try


            ' Unlike CopyAvailableRightClickOptions, these values are copied unchanged. They
            ' are not checked against this product's logging, script runner or installer type,
            ' so unsupported options can be carried over.
            RightClickOptions.IsKillSwitchEnabled = source.RightClickOptions.IsKillSwitchEnabled
            RightClickOptions.IsSkipSwitchEnabled = source.RightClickOptions.IsSkipSwitchEnabled
            RightClickOptions.PreCommand = source.RightClickOptions.PreCommand
            RightClickOptions.PreCommandArgument = source.RightClickOptions.PreCommandArgument
            RightClickOptions.AbortOnPreScriptFail = source.RightClickOptions.AbortOnPreScriptFail
            RightClickOptions.PostCommand = source.RightClickOptions.PostCommand
            RightClickOptions.PostCommandArgument = source.RightClickOptions.PostCommandArgument
            RightClickOptions.IsDeleteShortCutEnabled = source.RightClickOptions.IsDeleteShortCutEnabled
            RightClickOptions.IsDisableSelfUpdaterEnabled = source.RightClickOptions.IsDisableSelfUpdaterEnabled
            RightClickOptions.IsLoggingEnabled = source.RightClickOptions.IsLoggingEnabled
            RightClickOptions.VerboseLogging = source.RightClickOptions.VerboseLogging
            RightClickOptions.LoggingFolder = source.RightClickOptions.LoggingFolder
            ' LoggingSwitch belongs to the product, not to RightClickOptions. It is still
            ' copied with the logging options, even if this product has SupportsLogging False.
            LoggingSwitch = source.LoggingSwitch
            RightClickOptions.FailedInstallLogFolder = source.RightClickOptions.FailedInstallLogFolder
            RightClickOptions.AdditionalArg = source.RightClickOptions.AdditionalArg
            ' The recommended and required script fields are product-level settings. They are
            ' copied together with the acceptance and skip flags that control them.
            RecommendedPreScriptPath = source.RecommendedPreScriptPath
            RecommendedPreScriptDescription = source.RecommendedPreScriptDescription
            RecommendedPreScriptArgument = source.RecommendedPreScriptArgument
            RecommendedPreScriptSkipOnBadExit = source.RecommendedPreScriptSkipOnBadExit
            IsRecommendedPreScriptAccepted = source.IsRecommendedPreScriptAccepted
            RecommendedPostScriptPath = source.RecommendedPostScriptPath
            RecommendedPostScriptDescription = source.RecommendedPostScriptDescription
            RecommendedPostScriptArgument = source.RecommendedPostScriptArgument
            IsRecommendedPostScriptAccepted = source.IsRecommendedPostScriptAccepted
            RequiredPreScriptPath = source.RequiredPreScriptPath
            RequiredPreScriptDescription = source.RequiredPreScriptDescription
            RequiredPreScriptArgument = source.RequiredPreScriptArgument
            RequiredPreScriptSkipOnBadExit = source.RequiredPreScriptSkipOnBadExit
            RequiredPostScriptPath = source.RequiredPostScriptPath
            RequiredPostScriptDescription = source.RequiredPostScriptDescription
            RequiredPostScriptArgument = source.RequiredPostScriptArgument
            RightClickOptions.TransformFile = source.RightClickOptions.TransformFile
            RightClickOptions.CabTransformFile = source.RightClickOptions.CabTransformFile
            RightClickOptions.PrefixInstallLog = source.RightClickOptions.PrefixInstallLog

            ' As in CopyAvailableRightClickOptions, each list is emptied and then refilled, so
            ' earlier entries do not remain.
            RightClickOptions.AdditionalFiles.Clear()
            RightClickOptions.AdditionalFiles.AddRange(source.RightClickOptions.AdditionalFiles)

            RightClickOptions.AdditionalFolders.Clear()
            RightClickOptions.AdditionalFolders.AddRange(source.RightClickOptions.AdditionalFolders)
            ' ExcludedFromAutoEnroll is copied only here. CopyAvailableRightClickOptions
            ' leaves it untouched.
            RightClickOptions.ExcludedFromAutoEnroll = source.RightClickOptions.ExcludedFromAutoEnroll

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Manages the recommended prescript.
    ''' </summary>
    ''' <param name="isEnabled">if set to <c>true</c> [is prescript enabled].</param>
    ''' <param name="abortOnFailure">if set to <c>true</c> [abort on prescript failure].</param>
    Public Sub ManageRecommendedPrescript(ByRef isEnabled As Boolean, ByRef abortOnFailure As Boolean)
        IsRecommendedPreScriptAccepted = isEnabled
        ' The abortOnFailure value is stored in RecommendedPreScriptSkipOnBadExit. Both ByRef
        ' arguments are only read, never written back.
        RecommendedPreScriptSkipOnBadExit = abortOnFailure
    End Sub

    ''' <summary>
    ''' Manages the recommended postscript.
    ''' </summary>
    ''' <param name="isEnabled">if set to <c>true</c> [is postscript enabled].</param>
    Public Sub ManageRecommendedPostscript(ByRef isEnabled As Boolean)
        IsRecommendedPostScriptAccepted = isEnabled
    End Sub

    ''' <summary>
    ''' Manages the required prescript.
    ''' </summary>
    ''' <param name="abortOnFailure">if set to <c>true</c> [abort on prescript failure].</param>
    Public Sub ManageRequiredPrescript(ByRef abortOnFailure As Boolean)
        ' Stores abortOnFailure in RequiredPreScriptSkipOnBadExit. There is no enable flag for
        ' required scripts.
        RequiredPreScriptSkipOnBadExit = abortOnFailure
    End Sub

    ''' <summary>
    ''' Returns a <see cref="String" /> that represents the current <see cref="Object" />.
    ''' </summary>
    ''' <returns>
    ''' A <see cref="String" /> that represents the current <see cref="Object" />.
    ''' </returns>
    Public Overrides Function ToString() As String
        ' A blank or whitespace-only Name falls back to the default type name.
        If String.IsNullOrWhiteSpace(Name) Then
            Return MyBase.ToString()
        End If

        ' For example, Name "Viewer" and VendorName "Vendor" give "Viewer from Vendor". A
        ' blank VendorName gives just "Viewer".
        Return $"{Name}{If(Not String.IsNullOrWhiteSpace(VendorName), $" from {VendorName}", String.Empty)}"
    End Function
End Class
