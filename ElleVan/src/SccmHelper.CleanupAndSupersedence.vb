' Reads the WSUS cleanup switches from the site component configuration, clears administrative
' categories from superseded applications, and adds supersedence rules between applications. Reads
' go through ConnectionManager.QueryProcessor, and changes are saved with
' AppManWrapper.PutWithRetry. The cleanup query and the category clearing catch their exceptions
' and log them through Logger instead of throwing, while AddSupersedenceRelationship lets errors
' reach its caller. The nested ConsoleFolder structure models a named folder with an ID and a list
' of child folders.
Imports System.ComponentModel
Imports System.IO
Imports PelbeFen.Enums
Imports VellaRix
Imports TordeNia
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement
Imports VelbeMex.DataAccess

Partial Public Class SccmHelper

#Region "Public Methods"

    ''' <summary>
    ''' Gets enabled WSUS Cleanup tasks
    ''' </summary>
    Public Function GetEnabledCleanupTasks() As Tuple(Of String, String, String)
        ' Starts with three empty strings, so the caller gets ("", "", "") when the query returns
        ' no rows or fails. The order of the tuple is cleanup, indexing, then obsolete updates.
        Dim enabledTasks = Tuple.Create(Of String, String, String)(String.Empty, String.Empty, String.Empty)
        Dim query As String
        Dim queryResults As WqlQueryResultsObject

        Try
            query = "SELECT * FROM SMS_SCI_Component WHERE FileType=2 AND ComponentName='SMS_WSUS_CONFIGURATION_MANAGER' AND ItemType='Component'"
            queryResults = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            ' Each returned row overwrites the tuple, so if several components match, only the
            ' last one's values are returned.
            For Each component As WqlResultObject In queryResults
                Dim removeDeclined = GetPropertyValue(component, "Call WSUS Cleanup", "Value")
                Dim indexing = GetPropertyValue(component, "Call WSUS Indexing", "Value")
                Dim obsoleteUpdates = GetPropertyValue(component, "Call WSUS Delete Obselete Updates", "Value")

                enabledTasks = Tuple.Create(Of String, String, String)(removeDeclined, indexing, obsoleteUpdates)
            Next
        Catch ex As Exception
            Logger.WriteException("while getting enabled WSUS cleanup tasks in ConfigMgr" & ChrW(&H202F) & "console", ex)
        End Try

        Return enabledTasks
    End Function

    ''' <summary>
    ''' Any exception, such as a missing property or value name, is turned into an empty string.
    ''' Callers therefore cannot tell a missing setting from one that is set but empty.
    ''' </summary>
    Private Function GetPropertyValue(component As WqlResultObject, propertyName As String, valueName As String) As String
        Try
            Return component.EmbeddedProperties(propertyName).PropertyList(valueName)
        Catch ex As Exception
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Clears the list of Administrative Categories for superseded applications
    ''' </summary>
    ''' <param name="contentResolver">An instance of <see cref="ConfigMgrProductContentResolver"/>.</param>
    Public Sub RemoveAdminCategories(contentResolver As ConfigMgrProductContentResolver)
        ' Only applications marked Superseded with a non-empty PackageId are processed. The Try
        ' sits inside this loop, so a failure stops the remaining package paths of the current
        ' application but does not stop the other applications.
        For Each appContent In contentResolver.AppContents.
            Where(Function(app) app.Superseded AndAlso Not String.IsNullOrEmpty(app.PackageId))

            Try
                For Each packagePath In GetPackagePaths(appContent.PackageDirectory.FullName)

                    ' Skips directories without a package.xml, and also packages whose settings
                    ' give a blank PackageID, before any lookup against the site is made.
                    If File.Exists(Path.Combine(packagePath, "package.xml")) = False Then
                        Continue For
                    End If

                    Dim modelContent As New AppSettings(packagePath)

                    If String.IsNullOrWhiteSpace(modelContent.PackageID) Then
                        Continue For
                    End If

                    Logger.Write(String.Format("Found a superseded application: {0}", packagePath))

                    Dim name As String = GetApplicationModelNameFromPackage(modelContent.PackageID)
                    Dim app As AppManWrapper = GetApplicationFromModelName(name)

                    ' Each category ID is logged before the list is replaced with an empty array,
                    ' and the change is saved only when there was something to remove, which
                    ' avoids a write for applications that have no categories.
                    If app.CategoryIds.Length > 0 Then
                        Logger.Write(String.Format("Identified {0} Administrative Categories to be removed from {1}.", app.CategoryIds.Length, app.InnerAppManObject.Name), Logger.Severity.Information)
                        For Each cat In app.CategoryIds
                            Logger.Write(String.Format("Will remove category with ID {0}", cat), Logger.Severity.Information)
                        Next

                        app.CategoryIds = New String() {}
                        app.PutWithRetry()
                    Else
                        Logger.Write(String.Format("No need to clear list of Administrative Categories for {0} because it is an empty list.", app.InnerAppManObject.Name))
                    End If
                Next
            Catch ex As Exception
                Logger.WriteException("while clearing administrative categories for retained applications", ex)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Adds a supersedence relationship between two applications
    ''' </summary>
    ''' <param name="oldApp">The application object to be superseded.</param>
    ''' <param name="newApp">The new application object.</param>
    Public Sub AddSupersedenceRelationship(oldApp As AppManWrapper, ByRef newApp As AppManWrapper)
        ' Both wrappers must hold Application objects, or DirectCast throws. Only the first
        ' deployment type of each application is used, so each needs at least one deployment type.
        Dim oldAppObject = DirectCast(oldApp.InnerAppManObject, Application)
        Dim newAppObject = DirectCast(newApp.InnerAppManObject, Application)

        Dim expression As New Expressions.DeploymentTypeIntentExpression(oldAppObject.Id.Scope,
                                                                         oldAppObject.Id.Name, 0,
                                                                         oldAppObject.DeploymentTypes(0).Id.Scope,
                                                                         oldAppObject.DeploymentTypes(0).Name, 0,
                                                                         Expressions.DeploymentTypeDesiredState.Prohibited, True)
        Dim rule As New Rules.DeploymentTypeRule(Rules.NoncomplianceSeverity.None, Nothing, expression)
        ' The rule refers to the old application's first deployment type with desired state
        ' Prohibited and is added to the new application's first deployment type. Only newApp is
        ' saved; oldApp is not written back.
        newAppObject.DeploymentTypes(0).Supersedes.Add(rule)
        newApp.PutWithRetry()
    End Sub

#End Region

    Public Structure ConsoleFolder
        Implements IComparable(Of ConsoleFolder)

        Private _name As String
        Private _id As Integer
        Private _childFolders As List(Of ConsoleFolder)

        Public Sub New(folderName As String, folderId As Integer)
            _name = folderName
            _id = folderId
            _childFolders = New List(Of ConsoleFolder)()
        End Sub

        Public ReadOnly Property Name() As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Id() As Integer
            Get
                Return _id
            End Get
        End Property

        ''' <summary>
        ''' Returns the list itself rather than a copy, so callers add children directly to it.
        ''' Because List is a reference type, copies of this structure share one child list, and a
        ''' default ConsoleFolder has Nothing here.
        ''' </summary>
        Public ReadOnly Property ChildFolders() As List(Of ConsoleFolder)
            Get
                Return _childFolders
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function

        Public Function CompareTo(other As ConsoleFolder) As Integer Implements IComparable(Of ConsoleFolder).CompareTo
            Return Name.CompareTo(other.Name)
        End Function
    End Structure

End Class
