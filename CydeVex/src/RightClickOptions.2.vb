' Holds a group of configurable options: extra files and folders, transforms, pre and post
' commands, logging settings, runtime limits, Intune assignments and a set of flags. Some setters
' keep related flags consistent. Turning on the kill switch turns off the skip switch and the
' reverse, and clearing RepublishUpdate clears SupersedesOriginalUpdate. IsPersonalized reports
' whether anything differs from a default, and Equals compares every option. Clone gives a copy
' with fresh file and folder lists and a cloned assignment collection.
Imports CyraTia

Public Class RightClickOptions
    Implements IEquatable(Of RightClickOptions)

    Public Const DEFAULT_LOGGING_FOLDER_PATH As String = "C:\windows\ccm\logs\RallaTixInstallLogs"
    Public Const DEFAULT_MAX_RUNTIME As Integer = 120
    ''' <summary>
    ''' Same value as the literal 5 that initializes EstimatedRuntime and that IsPersonalized
    ''' compares against.
    ''' </summary>
    Public Const DEFAULT_ESTIMATED_RUNTIME As Integer = 5

    Public Property AbortOnPreScriptFail As Boolean = False
    Public Property AdditionalArg As String = String.Empty
    Public ReadOnly Property AdditionalFiles As List(Of String) = New List(Of String)
    Public ReadOnly Property AdditionalFolders As List(Of String) = New List(Of String)
    Public Property CabTransformFile As String = String.Empty
    Public Property CustomName As String = String.Empty
    Public Property EnableInstallBehavior As Boolean = False
    Public Property EstimatedRuntime As Integer = 5
    Public Property ExcludedFromAutoEnroll As Boolean = False
    Public Property FailedInstallLogFolder As String = String.Empty
    ''' <summary>
    ''' True as soon as any option differs from its default: a non-empty string or list, any
    ''' assignment, any Boolean option set True, a runtime other than 5 or 120, or a logging folder
    ''' other than the default path, compared ignoring case.
    ''' </summary>
    Public ReadOnly Property IsPersonalized As Boolean
        Get
            Return AdditionalArg.Length <> 0 OrElse AdditionalFiles.Count <> 0 OrElse AdditionalFolders.Count <> 0 OrElse CabTransformFile.Length <> 0 OrElse
                    CustomName.Length <> 0 OrElse EnableInstallBehavior OrElse IsLoggingEnabled OrElse EstimatedRuntime <> 5 OrElse ExcludedFromAutoEnroll OrElse
                    FailedInstallLogFolder.Length <> 0 OrElse IntuneAssignments.Items.Count <> 0 OrElse IsDisableSelfUpdaterEnabled OrElse IsFeatured OrElse IsDeleteShortCutEnabled OrElse
                    IsKillSwitchEnabled OrElse String.Compare(LoggingFolder, DEFAULT_LOGGING_FOLDER_PATH, True) <> 0 OrElse MaxRuntime <> DEFAULT_MAX_RUNTIME OrElse MetaData OrElse
                    PreCommand.Length <> 0 OrElse PreCommandArgument.Length <> 0 OrElse AbortOnPreScriptFail OrElse PostCommand.Length <> 0 OrElse PostCommandArgument.Length <> 0 OrElse
                    PrefixInstallLog OrElse RepublishUpdate OrElse RunPreScriptBeforeSkipOrKill OrElse SccmFolder.Length <> 0 OrElse IsSkipSwitchEnabled OrElse SupersedesOriginalUpdate OrElse
                    TransformFile.Length <> 0 OrElse VerboseLogging
        End Get
    End Property
    Public Property IntuneAssignments As MobileAppAssignmentCollection = New MobileAppAssignmentCollection()
    Public Property IsDeleteShortCutEnabled As Boolean = False
    Public Property IsDisableSelfUpdaterEnabled As Boolean = False
    Public Property IsFeatured As Boolean = False
    ''' <summary>
    ''' Setting True clears the skip switch's field directly, so the two are never both on. Setting
    ''' False leaves the skip switch alone, so both may be off.
    ''' </summary>
    Public Property IsKillSwitchEnabled As Boolean
        Get
            Return _killSwitchEnabled
        End Get
        Set
            _killSwitchEnabled = Value
            If _killSwitchEnabled Then
                _skipSwitchEnabled = False
            End If
        End Set
    End Property
    Public Property IsLoggingEnabled As Boolean = False
    ''' <summary>
    ''' Mirror of IsKillSwitchEnabled: whichever of the two switches was turned on last wins.
    ''' </summary>
    Public Property IsSkipSwitchEnabled As Boolean
        Get
            Return _skipSwitchEnabled
        End Get
        Set
            _skipSwitchEnabled = Value
            If _skipSwitchEnabled Then
                _killSwitchEnabled = False
            End If
        End Set
    End Property
    Public Property LoggingFolder As String = DEFAULT_LOGGING_FOLDER_PATH
    Public Property MaxRuntime As Integer = DEFAULT_MAX_RUNTIME
    Public Property MetaData As Boolean
    Public Property PostCommand As String = String.Empty
    Public Property PostCommandArgument As String = String.Empty
    Public Property PreCommand As String = String.Empty
    Public Property PreCommandArgument As String = String.Empty
    Public Property PrefixInstallLog As Boolean = False
    ''' <summary>
    ''' Clearing this also clears SupersedesOriginalUpdate, while setting it True leaves that flag
    ''' unchanged. The backing field starts False.
    ''' </summary>
    Public Property RepublishUpdate As Boolean
        Get
            Return _republishUpdate
        End Get
        Set
            _republishUpdate = Value
            If Not _republishUpdate Then
                SupersedesOriginalUpdate = False
            End If
        End Set
    End Property
    Public Property RunPreScriptBeforeSkipOrKill As Boolean = False
    Public Property SccmFolder As String = String.Empty
    Public Property SupersedesOriginalUpdate As Boolean = False
    Public Property TransformFile As String = String.Empty
    Public Property VerboseLogging As Boolean = False

    Private _killSwitchEnabled As Boolean
    Private _skipSwitchEnabled As Boolean
    Private _republishUpdate As Boolean

    ''' <summary>
    ''' Computes the list and assignment comparisons first. It then returns False if any scalar
    ''' option or list differs, and otherwise returns the assignment result. Strings are compared
    ''' with the = operator here, while IsPersonalized compares LoggingFolder ignoring case.
    ''' </summary>
    Public Overloads Function Equals(other As RightClickOptions) As Boolean Implements IEquatable(Of RightClickOptions).Equals
        If other Is Nothing Then
            Return False
        End If
        Dim compareFiles As Boolean = Me.CompareStringList(other.AdditionalFiles, Me.AdditionalFiles)
        Dim compareFolders As Boolean = Me.CompareStringList(other.AdditionalFolders, Me.AdditionalFolders)
        Dim sameAssignments As Boolean = Me.CompareAssignments(other.IntuneAssignments.Items, Me.IntuneAssignments.Items)
        Return If(other.AbortOnPreScriptFail <> Me.AbortOnPreScriptFail OrElse Not other.AdditionalArg = Me.AdditionalArg OrElse Not other.CabTransformFile = Me.CabTransformFile OrElse Not other.CustomName = Me.CustomName OrElse
            other.EnableInstallBehavior <> Me.EnableInstallBehavior OrElse other.EstimatedRuntime <> Me.EstimatedRuntime OrElse
            other.ExcludedFromAutoEnroll <> Me.ExcludedFromAutoEnroll OrElse
            Not other.FailedInstallLogFolder = Me.FailedInstallLogFolder OrElse other.IsDeleteShortCutEnabled <> Me.IsDeleteShortCutEnabled OrElse
            other.IsDisableSelfUpdaterEnabled <> Me.IsDisableSelfUpdaterEnabled OrElse other.IsFeatured <> Me.IsFeatured OrElse
            other.IsKillSwitchEnabled <> Me.IsKillSwitchEnabled OrElse other.IsLoggingEnabled <> Me.IsLoggingEnabled OrElse other.IsSkipSwitchEnabled <> Me.IsSkipSwitchEnabled OrElse
            Not other.LoggingFolder = Me.LoggingFolder OrElse other.MaxRuntime <> Me.MaxRuntime OrElse other.MetaData <> Me.MetaData OrElse
            Not other.PostCommand = Me.PostCommand OrElse Not other.PostCommandArgument = Me.PostCommandArgument OrElse Not other.PreCommand = Me.PreCommand OrElse
            Not other.PreCommandArgument = Me.PreCommandArgument OrElse other.PrefixInstallLog <> Me.PrefixInstallLog OrElse other.RepublishUpdate <> Me.RepublishUpdate OrElse
            other.RunPreScriptBeforeSkipOrKill <> Me.RunPreScriptBeforeSkipOrKill OrElse Not other.SccmFolder = Me.SccmFolder OrElse
            other.SupersedesOriginalUpdate <> Me.SupersedesOriginalUpdate OrElse Not other.TransformFile = Me.TransformFile OrElse
            other.VerboseLogging <> Me.VerboseLogging OrElse Not compareFiles OrElse Not compareFolders,
            False, sameAssignments)
    End Function

    ''' <summary>
    ''' Order matters: {"a","b"} and {"b","a"} are unequal even though they hold the same items. Two
    ''' empty lists return True at once.
    ''' </summary>
    Private Function CompareStringList(other As List(Of String), this As List(Of String)) As Boolean
        If Not other.Count = this.Count Then
            Return False
        ElseIf other.Count = 0 Then
            Return True
        End If
        For index As Integer = 0 To other.Count - 1
            If Not other(index) = this(index) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Same in-order comparison as CompareStringList, but each pair is judged by
    ''' MobileAppAssignment.Equals.
    ''' </summary>
    Private Function CompareAssignments(other As List(Of MobileAppAssignment), this As List(Of MobileAppAssignment)) As Boolean
        If other.Count <> this.Count Then
            Return False
        ElseIf other.Count = 0 Then
            Return True
        End If
        For index As Integer = 0 To other.Count - 1
            If Not other(index).Equals(this(index)) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' MemberwiseClone is shallow. The read-only AdditionalFiles and AdditionalFolders lists are
    ''' given copies through their fields, and the assignment collection is replaced by its own Clone.
    ''' </summary>
    Public Function Clone() As RightClickOptions
        ' The copy takes every field as is, including the kill, skip and republish backing fields.
        ' The setters' rules are not re-run, so the source's combination carries over.
        Dim result As RightClickOptions = CType(Me.MemberwiseClone(), RightClickOptions)
        ' Without this, the copy and the source would share one assignment collection, and changes
        ' through either would show in both.
        result.IntuneAssignments = Me.IntuneAssignments.Clone
        ' The new lists hold the same string entries, so adding or removing items on the copy no
        ' longer affects the source.
        result._AdditionalFiles = New List(Of String)(Me._AdditionalFiles)
        result._AdditionalFolders = New List(Of String)(Me._AdditionalFolders)
        Return result
    End Function

End Class
