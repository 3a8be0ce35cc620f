Option Strict On
Option Explicit On
Option Infer On

Imports System.ComponentModel
Imports CyraTia
Imports PelbeFen

''' <summary>
''' Per-product options. IsPersonalized reports whether any setting differs from a new instance's
''' starting value, Equals compares two sets setting by setting, and Clone returns a copy whose
''' lists are separate objects.
''' </summary>
Public Class RightClickOptions
    Implements IEquatable(Of RightClickOptions)

    ''' <summary>
    ''' This is both the starting LoggingFolder and the baseline IsPersonalized compares against.
    ''' Changing it changes which saved folders count as customized.
    ''' </summary>
    Public Const DEFAULT_LOGGING_FOLDER_PATH As String = "C:\windows\ccm\logs\RallaTixInstallLogs"
#Region "Properties"
    Public Property AbortOnPreScriptFail As Boolean = False
    ''' <summary>
    ''' Add 32-Bit system detection and requirement.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Add32BitRequirement As Boolean = False
    ''' <summary>
    ''' This your property for your additional arguments
    ''' </summary>
    ''' <remarks></remarks>
    Public Property AdditionalArg As String = String.Empty

    ''' <summary>
    ''' Additional files to be added to the customized payload.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AdditionalFiles As List(Of String) = New List(Of String)
    ''' <summary>
    ''' Additional folders to be added to the customized payload.
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property AdditionalFolders As List(Of String) = New List(Of String)

    ''' <summary>
    ''' This option specifies a publisher provided transform file to be used with the cab applicability in ConfigMgr. 
    ''' </summary>
    Public Property CabTransformFile As String = String.Empty
    ''' <summary>
    ''' Custom name for the package
    ''' </summary>
    Public Property CustomName As String = String.Empty
    ''' <summary>
    ''' Enables the package to be used for a software installation policy.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EnableInstallBehavior As Boolean = False

    ''' <summary>
    ''' Sets the estimated runtime. Accepted values are 1 to 1000.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property EstimatedRuntime As Integer = 5

    ''' <summary>
    ''' Excludes the package from being added to and Auto-Enroll Policy Sets.
    ''' </summary>
    Public Property ExcludedFromAutoEnroll As Boolean = False


    ''' <summary>
    ''' Displays the custom location where you want the error logs to be stored if the installation fails.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FailedInstallLogFolder As String = String.Empty

    ''' <summary>
    ''' Determines whether you log the installation command line and error codes and messages.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsLoggingEnabled As Boolean = False

    ''' <summary>
    ''' Determines whether a package has been modified by a user
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property IsPersonalized As Boolean
        Get
            ' Each test compares a setting against the value a new instance starts with. If a
            ' default changes (5, 120, the Inherit flags, the enum defaults or
            ' DEFAULT_LOGGING_FOLDER_PATH), this line must change too. LoggingFolder is matched
            ' ignoring case, so the default path in other capitals still counts as unmodified.
            ' RecreateDetectionScript and Add32BitRequirement are not tested, so setting only
            ' those still returns False. Every string read with .Length and every list must be
            ' non-Nothing, or the getter throws. Only IntuneNamingConvention may be Nothing.
            Return AdditionalArg.Length <> 0 OrElse AdditionalFiles.Count <> 0 OrElse AdditionalFolders.Count <> 0 OrElse CabTransformFile.Length <> 0 OrElse CustomName.Length <> 0 OrElse EnableInstallBehavior OrElse IsLoggingEnabled OrElse EstimatedRuntime <> 5 OrElse Not InheritEstimatedRuntime OrElse MaxRuntime <> 120 OrElse Not InheritMaxRuntime OrElse ConfigMgrAllowUserInteraction OrElse Not InheritUserInteraction OrElse AppInstallBehavior <> InstallationBehavior.System OrElse Not InheritInstallationBehavior OrElse ConfigMgrAppLogonRequirement <> Enums.LogonRequirement.LoggedOnOrOff OrElse Not InheritLogonRequirement OrElse ConfigMgrAppProgramVisibility <> Enums.ProgramVisibility.Normal OrElse Not InheritProgramVisibility OrElse ConfigMgrAppRestartBehavior <> Enums.RestartBehavior.BasedOnExitCode OrElse Not InheritRestartBehavior OrElse ExcludedFromAutoEnroll OrElse FailedInstallLogFolder.Length <> 0 OrElse IntuneAssignments.Items.Count <> 0 OrElse IntuneCategoryIDs.Count <> 0 OrElse IntuneAppEspIDs.Count <> 0 OrElse Not String.IsNullOrEmpty(IntuneNamingConvention) OrElse SccmAdminCategories.Count <> 0 OrElse SccmUserCategories.Count <> 0 OrElse IsDisableSelfUpdaterEnabled OrElse IsFeatured OrElse IsDeleteShortCutEnabled OrElse IsKillSwitchEnabled OrElse String.Compare(LoggingFolder, DEFAULT_LOGGING_FOLDER_PATH, True) <> 0 OrElse MetaData OrElse PreCommand.Length <> 0 OrElse PreCommandArgument.Length <> 0 OrElse AbortOnPreScriptFail OrElse PostCommand.Length <> 0 OrElse PostCommandArgument.Length <> 0 OrElse PrefixInstallLog OrElse RepublishUpdate OrElse RunPreScriptBeforeSkipOrKill OrElse SccmFolder.Length <> 0 OrElse IsSkipSwitchEnabled OrElse SupersedesOriginalUpdate OrElse TransformFile.Length <> 0 OrElse VerboseLogging OrElse SccmAppUpdateMode <> Enums.UpdateMode.Update
        End Get
    End Property

    ''' <summary>
    ''' All Intune assignments marked to be used while enhanced
    ''' </summary>
    ''' <returns>MobileAppAssignmentCollection</returns>
    ''' <remarks></remarks>
    Public Property IntuneAssignments As MobileAppAssignmentCollection = New MobileAppAssignmentCollection

    ''' <summary>
    ''' Unlike AdditionalFiles, this list is settable, so Clone gives the copy its own list through the property.
    ''' Assigning Nothing makes IsPersonalized, Equals and Clone throw.
    ''' </summary>
    Public Property IntuneCategoryIDs As New List(Of String)

    Public Property IntuneAppEspIDs As New List(Of String)


    ''' <summary>
    ''' Custom Displayname in Intune
    ''' </summary>
    ''' <returns>String</returns>
    ''' <remarks></remarks>
    Public Property IntuneNamingConvention As String = String.Empty


    ''' <summary>
    ''' Deletes the Start menu shortcut set for an application after the installation.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsDeleteShortCutEnabled As Boolean = False

    ''' <summary>
    ''' Disables the update to the self updater task.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsDisableSelfUpdaterEnabled As Boolean = False

    ''' <summary>
    ''' Displays Custom icon and description in ConfigMgr.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property IsFeatured As Boolean = False

    Private _killSwitchEnabled As Boolean = False
    Public Property IsKillSwitchEnabled As Boolean
        Get
            Return _killSwitchEnabled
        End Get
        Set(value As Boolean)
            ' The setter writes the backing field, not IsSkipSwitchEnabled, so the two setters
            ' never call each other. Enabling kill turns skip off. Disabling kill leaves skip as
            ' it is. Through these setters both can be False, but never both True.
            _killSwitchEnabled = value
            If _killSwitchEnabled Then _skipSwitchEnabled = False
        End Set
    End Property

    Private _skipSwitchEnabled As Boolean = False
    Public Property IsSkipSwitchEnabled As Boolean
        Get
            Return _skipSwitchEnabled
        End Get
        Set(value As Boolean)
            ' This is the same rule as IsKillSwitchEnabled: enabling skip clears kill, and
            ' disabling skip leaves kill alone.
            _skipSwitchEnabled = value
            If _skipSwitchEnabled Then _killSwitchEnabled = False
        End Set
    End Property

    ''' <summary>
    ''' Allows changing of the logging directory
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LoggingFolder As String = DEFAULT_LOGGING_FOLDER_PATH


    ''' <summary>
    ''' Allows changes to the max runtime of the application to be increased before being killed. Valid options are 1 to 1000 minutes.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property MaxRuntime As Integer = 120

    ''' <summary>
    ''' Set package as meta data objects
    ''' </summary>
    ''' <remarks></remarks>
    Public Property MetaData As Boolean

    ''' <summary>
    ''' Allows execution of your package's scripts 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property PreCommand As String = String.Empty

    Public Property PreCommandArgument As String = String.Empty

    ''' <summary>
    ''' Places install logs in your chosen desitional folder
    ''' </summary>
    ''' <remarks></remarks>
    Public Property PrefixInstallLog As Boolean = False

#Region "Inherit Properties"

    ''' <summary>
    ''' IsPersonalized counts any of these set to False as a customization, even when the matching
    ''' Enhanced property still holds its default.
    ''' </summary>
    Public Property InheritInstallationBehavior As Boolean = True
    Public Property InheritLogonRequirement As Boolean = True
    Public Property InheritProgramVisibility As Boolean = True
    Public Property InheritUserInteraction As Boolean = True
    Public Property InheritMaxRuntime As Boolean = True
    Public Property InheritEstimatedRuntime As Boolean = True
    Public Property InheritRestartBehavior As Boolean = True

#End Region


#Region "Post Command"

    'These next two you will use for your input for the commands

    ''' <summary>
    ''' Executes a PowerShell script after the installation of the application.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property PostCommand As String = String.Empty

    Public Property PostCommandArgument As String = String.Empty


#End Region


#Region "Recreate Detectoin Script"

    ''' <summary>
    ''' Regenerates the detection script. Do not use this option unless you have deleted it.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RecreateDetectionScript As Boolean = False

#End Region

#Region "Republish Updated Packages"

    Private _republishUpdate As Boolean = False

    ''' <summary>
    ''' Causes the update to be republished to pick up any changes to a package. Works best in conjunction with the “Replace old update” option.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RepublishUpdate() As Boolean
        Get
            Return _republishUpdate
        End Get
        Set(ByVal value As Boolean)
            ' Only switching RepublishUpdate off clears SupersedesOriginalUpdate. Switching it on
            ' leaves SupersedesOriginalUpdate as it was. The SupersedesOriginalUpdate setter does
            ' not check this flag.
            _republishUpdate = value

            'republish update requires supersedesoriginalupdate to be enabled
            If _republishUpdate = False Then
                SupersedesOriginalUpdate = False
            End If
        End Set
    End Property

#End Region

    ''' <summary>
    ''' The Prescript will be used before a Skip or Kill configuration to determine whether the application is installed or not. The logging folder will be where the “Application Existence Manipulationlog” will be placed.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property RunPreScriptBeforeSkipOrKill As Boolean = False

    ''' <summary>
    ''' Creates a folder in the ConfigMgr console in which to store the packages in. Using this option. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SccmAdminCategories As New List(Of String)


    ''' <summary>
    ''' Places the package in the ConfigMgr Software Library in a custom location.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SccmFolder As String = String.Empty

    ''' <summary>
    ''' Creates a custom Software Center catalog category to store your groups of packages for your environment there.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SccmUserCategories As New List(Of String)

    ''' <summary>
    ''' You need to publish the update previously to be able to use this feature. While republishing the update the publisher will update the package to supersede the originally published update. Can be used in conjunction with “Republish updated packages” option.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property SupersedesOriginalUpdate As Boolean = False

    ''' <summary>
    ''' Allows you to provide a custom transform file to be applied as part of the installation of the package. The transformation file must be in a folder which is selected as an additional file or folder in order for it to get included in the application. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property TransformFile As String = String.Empty

    ''' <summary>
    ''' Verbose logging for deep logging.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property VerboseLogging As Boolean = False

#End Region


#Region "Enhanced Properties"

    ''' <summary>
    ''' These defaults are the baseline in IsPersonalized. Any other value marks the package as
    ''' personalized.
    ''' </summary>
    Public Property AppInstallBehavior As InstallationBehavior = InstallationBehavior.System
    Public Property ConfigMgrAppLogonRequirement As Enums.LogonRequirement = Enums.LogonRequirement.LoggedOnOrOff
    Public Property ConfigMgrAppProgramVisibility As Enums.ProgramVisibility = Enums.ProgramVisibility.Normal
    Public Property ConfigMgrAppRestartBehavior As Enums.RestartBehavior = Enums.RestartBehavior.BasedOnExitCode
    Public Property ConfigMgrAllowUserInteraction As Boolean = False
    Public Property SccmAppUpdateMode As Enums.UpdateMode = Enums.UpdateMode.Update

#End Region


    ''' <summary>
    ''' Every setting is compared, including RecreateDetectionScript and Add32BitRequirement, which
    ''' IsPersonalized ignores. So two option sets that both report not personalized can still be
    ''' unequal.
    ''' </summary>
    Public Overloads Function Equals(other As RightClickOptions) As Boolean Implements IEquatable(Of RightClickOptions).Equals
        If other Is Nothing Then Return False

        ' All list checks run before the scalar comparison, even when a scalar already differs.
        ' Both objects must therefore have non-Nothing lists and IntuneAssignments, or this
        ' throws.
        Dim additionalFilesCheck As Boolean = CompareStringList(other.AdditionalFiles, AdditionalFiles)
        Dim additionalFolderCheck As Boolean = CompareStringList(other.AdditionalFolders, AdditionalFolders)

        Dim assignmentCheck As Boolean = CompareAssignments(other.IntuneAssignments.Items, IntuneAssignments.Items)
        Dim intuneCategoryIdCheck As Boolean = CompareStringList(other.IntuneCategoryIDs, IntuneCategoryIDs)
        Dim intuneEspAppCheck As Boolean = CompareStringList(other.IntuneAppEspIDs, IntuneAppEspIDs)

        Dim sccmAdminCategoryTest As Boolean = CompareStringList(other.SccmAdminCategories, SccmAdminCategories)
        Dim sccmUserCategoryTest As Boolean = CompareStringList(other.SccmUserCategories, SccmUserCategories)

        ' Visual Basic's = treats Nothing and an empty string as equal, so a Nothing CustomName
        ' matches String.Empty here.
        Return other.AbortOnPreScriptFail = AbortOnPreScriptFail AndAlso
            (other.AdditionalArg = AdditionalArg AndAlso
            other.CabTransformFile = CabTransformFile AndAlso
            other.CustomName = CustomName AndAlso
            other.EnableInstallBehavior = EnableInstallBehavior AndAlso
            other.EstimatedRuntime = EstimatedRuntime AndAlso
            other.ExcludedFromAutoEnroll = ExcludedFromAutoEnroll AndAlso
            other.FailedInstallLogFolder = FailedInstallLogFolder AndAlso
            other.IsDeleteShortCutEnabled = IsDeleteShortCutEnabled AndAlso
            other.IsDisableSelfUpdaterEnabled = IsDisableSelfUpdaterEnabled AndAlso
            other.IsFeatured = IsFeatured AndAlso
            other.IsKillSwitchEnabled = IsKillSwitchEnabled AndAlso
            other.IsLoggingEnabled = IsLoggingEnabled AndAlso
            other.IsSkipSwitchEnabled = IsSkipSwitchEnabled AndAlso
            other.LoggingFolder = LoggingFolder AndAlso
            other.MaxRuntime = MaxRuntime AndAlso
            other.MetaData = MetaData AndAlso
            other.PostCommand = PostCommand AndAlso
            other.PostCommandArgument = PostCommandArgument AndAlso
            other.PreCommand = PreCommand AndAlso
            other.PreCommandArgument = PreCommandArgument AndAlso
            other.PrefixInstallLog = PrefixInstallLog AndAlso
            other.RecreateDetectionScript = RecreateDetectionScript AndAlso
            other.RepublishUpdate = RepublishUpdate AndAlso
            other.RunPreScriptBeforeSkipOrKill = RunPreScriptBeforeSkipOrKill AndAlso
            other.SccmFolder = SccmFolder AndAlso
            other.SupersedesOriginalUpdate = SupersedesOriginalUpdate AndAlso
            other.TransformFile = TransformFile AndAlso
            other.VerboseLogging = VerboseLogging AndAlso
            other.ConfigMgrAllowUserInteraction = ConfigMgrAllowUserInteraction AndAlso
            other.AppInstallBehavior = AppInstallBehavior AndAlso
            other.ConfigMgrAppLogonRequirement = ConfigMgrAppLogonRequirement AndAlso
            other.ConfigMgrAppProgramVisibility = ConfigMgrAppProgramVisibility AndAlso
            other.ConfigMgrAppRestartBehavior = ConfigMgrAppRestartBehavior AndAlso
            other.InheritInstallationBehavior = InheritInstallationBehavior AndAlso
            other.InheritLogonRequirement = InheritLogonRequirement AndAlso
            other.InheritProgramVisibility = InheritProgramVisibility AndAlso
            other.InheritUserInteraction = InheritUserInteraction AndAlso
            other.InheritMaxRuntime = InheritMaxRuntime AndAlso
            other.InheritEstimatedRuntime = InheritEstimatedRuntime AndAlso
            other.InheritRestartBehavior = InheritRestartBehavior AndAlso
            other.SccmAppUpdateMode = SccmAppUpdateMode AndAlso
            other.Add32BitRequirement = Add32BitRequirement AndAlso
            additionalFilesCheck AndAlso
            additionalFolderCheck AndAlso
            assignmentCheck AndAlso
            intuneCategoryIdCheck AndAlso
            intuneEspAppCheck AndAlso
            sccmAdminCategoryTest AndAlso
            sccmUserCategoryTest AndAlso
            other.IntuneNamingConvention = IntuneNamingConvention)
    End Function

    ''' <summary>
    ''' Assignments are compared position by position with MobileAppAssignment.Equals. The same
    ''' assignments in a different order compare as unequal.
    ''' </summary>
    Private Function CompareAssignments(other As List(Of MobileAppAssignment), this As List(Of MobileAppAssignment)) As Boolean
        If other.Count <> this.Count Then Return False
        If other.Count = 0 Then Return True

        For i As Integer = 0 To other.Count - 1
            If Not (other(i).Equals(this(i))) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The comparison is order-sensitive and case-insensitive. {"App","Tools"} equals
    ''' {"app","TOOLS"} but not {"Tools","App"}. If either list is Nothing, this throws.
    ''' </summary>
    Private Function CompareStringList(other As List(Of String), this As List(Of String)) As Boolean
        If other.Count <> this.Count Then Return False
        If other.Count = 0 Then Return True

        For counter As Integer = 0 To other.Count - 1
            If Not (String.Compare(other(counter), this(counter), True) = 0) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' The lazy man's deep copy. (Sorry)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Clone() As RightClickOptions
        ' MemberwiseClone copies field values. Without the steps below, the copy and the source
        ' would share the same list objects, and adding a category to one would show in the other.
        ' Strings are immutable, so sharing the elements themselves does no harm.
        Dim ret As RightClickOptions = CType(MemberwiseClone(), RightClickOptions)
        'List options need their own collections
        ret.IntuneAssignments = IntuneAssignments.Clone()
        ret._AdditionalFiles = New List(Of String)(_AdditionalFiles)
        ret._AdditionalFolders = New List(Of String)(_AdditionalFolders)
        ' Copying item by item builds a new list with the same strings in the same order. That
        ' keeps the order-sensitive CompareStringList result True between source and copy.
        ret.IntuneCategoryIDs = New List(Of String)
        For Each item In IntuneCategoryIDs
            ret.IntuneCategoryIDs.Add(item)
        Next
        ret.IntuneAppEspIDs = New List(Of String)
        For Each item In IntuneAppEspIDs
            ret.IntuneAppEspIDs.Add(item)
        Next
        ret.SccmAdminCategories = New List(Of String)
        For Each item In SccmAdminCategories
            ret.SccmAdminCategories.Add(item)
        Next
        ret.SccmUserCategories = New List(Of String)
        For Each item In SccmUserCategories
            ret.SccmUserCategories.Add(item)
        Next

        Return ret
    End Function

End Class
