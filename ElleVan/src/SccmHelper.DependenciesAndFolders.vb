' Keeps two kinds of Configuration Manager data in order: dependency links between applications'
' deployment types, and the console folder tree that objects are filed in. The dependency methods
' find related applications through SMS_AppDependenceRelation_Flat. They edit the dependency rules
' inside the deserialized Application model and write the result back with PutWithRetry. The
' folder methods resolve a backslash path one segment at a time, and each segment that is not
' found is created by CreateConsoleFolder, which calls the lookup again to read back the new
' node's ID. Most methods catch and log exceptions and then return a fallback (an empty or partial
' list, 0 or -1) instead of throwing.
Imports System.Management
Imports System.Security.AccessControl
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports Microsoft.SystemsManagementServer.DesiredConfigurationManagement
Imports VellaRix

Partial Public Class SccmHelper

#Region " Dependences "

    ''' <summary>
    ''' Points the dependencies of an application from an old deployment type to a new one
    ''' </summary>
    Private Sub UpdateAppDependencyReference(appCIID As String, oldDTID As ObjectId, newDTID As ObjectId)
        Try
            Logger.Write($"Updating dependencies for: {GetApplicationTitleFromCIID(appCIID)}", Logger.Severity.Information)

            Dim newApp = GetApplicationFromCIID(appCIID)
            Dim modelApp As Application = newApp.InnerAppManObject

            ' Every deployment type's dependency rules are rewritten. An application with no
            ' deployment types has nothing to rewrite.
            For Each appDT As DeploymentType In modelApp.DeploymentTypes
                ' The rules are collected and then written back after Clear, so the collection is
                ' rebuilt from the same rule objects, in their original order, now holding any
                ' edited intents.
                Dim newDTs As New List(Of Rules.DeploymentTypeRule)

                For Each DTdep As Rules.DeploymentTypeRule In appDT.Dependencies
                    Dim expression As Expressions.DeploymentTypeExpression = DTdep.Expression
                    ' The typed For Each casts each operand to DeploymentTypeIntentExpression. An
                    ' operand of another type throws, the Catch logs it, and nothing is saved for
                    ' this application.
                    For Each intent As Expressions.DeploymentTypeIntentExpression In expression.Operands

                        ' The authoring scope is compared ignoring case, but the logical name is
                        ' compared with case, so a name that differs only in case is not
                        ' redirected.
                        If String.Compare(intent.DeploymentTypeAuthoringScopeId, oldDTID.Scope, True) = 0 AndAlso
                           String.Compare(intent.DeploymentTypeLogicalName, oldDTID.Name) = 0 Then

                            intent.DeploymentTypeAuthoringScopeId = newDTID.Scope
                            intent.DeploymentTypeLogicalName = newDTID.Name

                        End If
                    Next
                    newDTs.Add(DTdep)
                Next

                appDT.Dependencies.Clear()
                For Each newDT As Rules.DeploymentTypeRule In newDTs
                    appDT.Dependencies.Add(newDT)
                Next
            Next

            ' The edited model is assigned back to the wrapper before saving. A failure here is
            ' only logged, so the caller gets no signal that the reference was not moved.
            newApp.InnerAppManObject = modelApp
            newApp.Featured = newApp.Featured
            newApp.PutWithRetry()
        Catch ex As Exception
            Logger.Write($"An error occurred while updating a dependency in application {appCIID}: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a list of the IDs of all applications that have appId as a dependent application
    ''' </summary>
    Private Function GetDependentAppIdList(appId As String) As List(Of String)
        Dim result As New List(Of String)

        Try

            ' Each relation row whose target is appId adds its source CIID, so the list holds the
            ' applications that depend on appId.
            Dim query = $"SELECT FromApplicationCIID FROM SMS_AppDependenceRelation_Flat WHERE ToApplicationCIID='{EscapeWqlValue(appId)}'"

            Dim qResults = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            For Each qResult As WqlResultObject In qResults
                result.Add(qResult.PropertyList("FromApplicationCIID"))
            Next

        Catch ex As Exception
            Logger.Write($"Can't get ID of applications dependent of {appId}: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        ' If the query fails partway, the IDs gathered before the failure are still returned, so
        ' an empty list can mean either no dependents or an error.
        Return result
    End Function

    ''' <summary>
    ''' Returns a list of Application IDs that are NOT dependent on this application but ARE related to this application.
    ''' i.e.: Adobe Acrobat Reader Patches, Adobe Core Runtime
    ''' </summary>
    Public Function GetReferalApplicationIDs(scopeId As String, nameId As String) As List(Of String)
        GetReferalApplicationIDs = New List(Of String)
        Try

            ' ModelName is matched as "scope/name", and both parts are escaped separately around
            ' the literal slash.
            Dim query = $"SELECT CI_ID FROM SMS_ApplicationLatest WHERE ModelName='{EscapeWqlValue(scopeId)}/{EscapeWqlValue(nameId)}'"

            Dim qResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            Dim appCiId As String = ""

            ' Only the first matching row is used, because the loop exits after reading one CI_ID.
            For Each qResult As WqlResultObject In qResults
                appCiId = qResult.PropertyList("CI_ID")
                Exit For
            Next

            ' The dependence lookup here is the same as in GetDependentAppIdList, run on the CI_ID
            ' found above.
            query = $"SELECT FromApplicationCIID FROM SMS_AppDependenceRelation_Flat WHERE ToApplicationCIID='{EscapeWqlValue(appCiId)}'"

            qResults = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            For Each qResult As WqlResultObject In qResults
                GetReferalApplicationIDs.Add(qResult.PropertyList("FromApplicationCIID"))
            Next

        Catch ex As Exception
            Logger.Write(ex.Message, Logger.Severity.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Returns the number of dependency of application
    ''' </summary>
    ''' <param name="app">The application</param>
    ''' <returns></returns>
    Public Function GetDependencyCount(ByRef app As Application) As Short
        ' Every operand of every dependency rule is counted. For example, one deployment type with
        ' a rule of 3 operands plus another with rules of 1 and 2 operands gives 6.
        Dim i As Integer = 0

        ' Any exception stops the count silently, and the total reached so far is returned.
        Try
            For Each d As DeploymentType In app.DeploymentTypes
                For Each dependency As Rules.DeploymentTypeRule In d.Dependencies
                    Dim expression As Expressions.DeploymentTypeExpression = dependency.Expression
                    i += expression.Operands.Count
                Next
            Next

        Catch
        End Try

        Return i
    End Function

    ''' <summary>
    ''' Removes a relationship between the application and its referencing applications
    ''' </summary>
    Public Sub DeleteDependencyRelationShip(scopeId As String, nameId As String)
        ' Only the applications that depend on this one are edited, and an empty list leaves
        ' nothing to do.
        Dim referalAppIDs As List(Of String) = GetReferalApplicationIDs(scopeId, nameId)

        For Each appId In referalAppIDs
            ' The default authoring scope is set again before each application is loaded.
            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)
            Dim wrapper = GetApplicationFromCIID(appId)
            Dim modelApp As Application = wrapper.InnerAppManObject

            Dim carryOverDTs As New List(Of DeploymentType)
            Dim newDTs As New List(Of DeploymentType)

            For Each DT As DeploymentType In modelApp.DeploymentTypes

                Dim hasDependency As Boolean = False
                For Each dependency As Rules.DeploymentTypeRule In DT.Dependencies

                    ' Matching intents are gathered first and removed after the loop, so Operands
                    ' is not changed while it is being enumerated.
                    Dim depIntents As New List(Of Expressions.DeploymentTypeIntentExpression)
                    Dim expression As Expressions.DeploymentTypeExpression = dependency.Expression
                    For Each intent As Expressions.DeploymentTypeIntentExpression In expression.Operands
                        ' Only the application logical name is compared, ignoring case, and
                        ' scopeId takes no part in matching. A rule whose operands all match stays
                        ' in Dependencies with no operands.
                        If String.Compare(intent.ApplicationLogicalName, nameId, True) = 0 Then
                            depIntents.Add(intent)
                            hasDependency = True
                        End If
                    Next

                    For Each DTI In depIntents
                        expression.Operands.Remove(DTI)
                    Next

                Next

                If hasDependency Then
                    carryOverDTs.Add(DT)
                Else
                    newDTs.Add(DT)
                End If

            Next

            ' Deployment types that lost an intent are moved to the end, and each group keeps its
            ' relative order. For example, A (changed), B (unchanged), C (changed) becomes B, A,
            ' C.
            If carryOverDTs.Count > 0 Then

                modelApp.DeploymentTypes.Clear()
                For Each DT In newDTs
                    modelApp.DeploymentTypes.Add(DT)
                Next

                For Each DT In carryOverDTs
                    modelApp.DeploymentTypes.Add(DT)
                Next

                ' The application is saved only when at least one intent was removed. There is no
                ' Try here, so a load or save failure reaches the caller and the remaining
                ' applications are skipped.
                wrapper.InnerAppManObject = modelApp
                wrapper.PutWithRetry()

            End If
        Next

    End Sub

#End Region

#Region " Console Folders "

    ''' <summary>
    ''' Create new folder
    ''' </summary>
    ''' <param name="folderPath"></param>
    Public Function CreateNewFolder(folderPath As String) As Integer
        ' Every missing segment of the path is created along the way. A result of 0 means either
        ' the root folder or a failure.
        Return GetConsoleFolderId(folderPath)
    End Function

    ''' <summary>
    ''' Loads the application folder structure from the SCCM console
    ''' </summary>
    ''' <returns>List of console folders</returns>
    Public Function GetConsoleFolderStructure(Optional rootFolderId As Integer = 0) As List(Of ConsoleFolder)
        GetConsoleFolderStructure = New List(Of ConsoleFolder)
        Try
            ' One query runs per folder, and the tree is built depth-first by calling this method
            ' again for each child's ID. A rootFolderId of 0 starts at the top level.
            Dim query = $"SELECT Name, ContainerNodeID FROM SMS_ObjectContainerNode WHERE ParentContainerNodeID='{rootFolderId}' AND ObjectType=6000"

            Dim qResults = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            If qResults IsNot Nothing Then
                For Each qResult As IResultObject In qResults
                    ' A parse or query failure ends only the current level. The inner call catches
                    ' its own errors, so an outer level keeps the partial child list and carries
                    ' on.
                    Dim newFolder As New ConsoleFolder(qResult.PropertyList("Name").ToString, Integer.Parse(qResult.PropertyList("ContainerNodeID")))
                    GetConsoleFolderStructure.Add(newFolder)
                    newFolder.ChildFolders.AddRange(GetConsoleFolderStructure(newFolder.Id))
                Next
            End If

        Catch ex As Exception
            Logger.Write($"{ex.Message}", Logger.Severity.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Returns the ContainerNodeID of a console folder.
    ''' </summary>
    ''' <param name="folderPath">The folder path in the form: A\B\C</param>
    ''' <returns>ContainerNodeID</returns>
    Private Function GetConsoleFolderId(folderPath As String) As Integer
        Try
            Logger.Write($"Getting console folder ID for {folderPath}")
            ' A leading "Applications" segment is dropped, ignoring case. For example,
            ' "Applications\Adobe\Reader" becomes "\Adobe\Reader", and "Applications" alone leaves
            ' no segments, so 0 is returned.
            If folderPath.Equals("applications", StringComparison.InvariantCultureIgnoreCase) OrElse
               folderPath.StartsWith("applications\", StringComparison.InvariantCultureIgnoreCase) Then
                folderPath = folderPath.Substring("applications".Length)
            End If
            ' Empty entries are removed, so leading, trailing or doubled backslashes add no
            ' segments.
            Dim folderArray = folderPath.Split({"\"c}, StringSplitOptions.RemoveEmptyEntries)

            Dim parentNodeId = 0
            For Each folderName In folderArray
                ' Each segment is looked up under the ID of the segment before it. A failed
                ' segment yields 0, and then 0 is returned without resolving further segments.
                parentNodeId = GetConsoleFolderId(folderName, parentNodeId)
                If parentNodeId = 0 Then Return 0
            Next

            Return parentNodeId

        Catch ex As Exception
            Logger.Write(ex.Message, Logger.Severity.Errors)
        End Try

        ' 0 is also returned after an exception, such as a Nothing path.
        Return 0 ' Application folder
    End Function

    ''' <summary>
    ''' Returns the ContainerNodeID of a console folder.
    ''' </summary>
    ''' <param name="folderName">The console folder name</param>
    ''' <param name="parentNodeId">Console folder ContainerNodeID</param>
    ''' <returns>ContainerNodeID</returns>
    Private Function GetConsoleFolderId(ByRef folderName As String, ByRef parentNodeId As Integer) As Integer
        Try
            Logger.Write($"Getting console folder ID for {folderName} with parentNodeId {parentNodeId.ToString}")

            ' All children of the parent are fetched, and the name is then matched in code.
            Dim query = $"SELECT Name, ContainerNodeID FROM SMS_ObjectContainerNode WHERE ParentContainerNodeID='{parentNodeId}' AND ObjectType=6000"

            Dim qResults = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            If qResults IsNot Nothing Then
                For Each qResult As IResultObject In qResults
                    Dim name = qResult.PropertyList("Name").ToString
                    Dim containerNodeID = Integer.Parse(qResult.PropertyList("ContainerNodeID"))
                    ' The name match ignores case, and the first match wins.
                    If String.Compare(name, folderName, True) = 0 Then
                        Return containerNodeID
                    End If
                Next
            End If

            ' When no child matches, this lookup creates the folder instead of failing, which is
            ' why a path lookup can add folders.
            Return CreateConsoleFolder(folderName, parentNodeId)

        Catch ex As Exception
            Logger.Write($"An error occurred while getting console folder ID for {folderName}: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        Return 0 ' Folder lookup failed
    End Function

    ''' <summary>
    ''' Creates a new console folder
    ''' </summary>
    ''' <param name="folderName">The console folder name</param>
    ''' <param name="parentNodeId">Console folder ContainerNodeID</param>
    ''' <returns>ContainerNodeID</returns>
    Private Function CreateConsoleFolder(ByRef folderName As String, ByRef parentNodeId As Integer) As Integer
        Try
            Logger.Write($"Creating console folder {folderName} for parentNodeId {parentNodeId.ToString}")

            ' SpawnInstance_ and Put_ are late-bound WMI object calls that create a new instance
            ' and write it.
            Dim conNode = GetObject("SMS_ObjectContainerNode").SpawnInstance_()
            conNode.Name = folderName
            conNode.ObjectType = 6000
            conNode.ParentContainerNodeID = parentNodeId
            conNode.Put_()

            ' The new node's ID is not taken from Put_. It is found by running the name lookup
            ' again under the same parent.
            Return GetConsoleFolderId(folderName, parentNodeId)

        Catch ex As Exception
            Logger.Write($"An error occurred while creating a console folder: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        Return 0 ' Folder creation failed
    End Function

    Public Function GetConsoleFolderIDForApplicationByPackageID(packageID As String) As Integer
        Try
            ' -1 comes only from an exception here. The delegate itself returns 0 when the
            ' application is filed in no folder.
            Dim modelName = GetApplicationModelNameFromPackage(packageID)

            Return GetConsoleFolderIDForApplicationByModelName(modelName)

        Catch ex As Exception
            Logger.Write($"{ex.Message}", Logger.Severity.Errors)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Returns the ContainerNodeID of the console folder that holds the application
    ''' </summary>
    ''' <returns>ContainerNodeID, 0 for the application folder, -1 on error</returns>
    Public Function GetConsoleFolderIDForApplicationByModelName(modelName As String) As Integer
        Try
            ' Only the first container row is used, and an object with no row is treated as
            ' sitting in the root folder.
            Dim query = $"SELECT ContainerNodeID FROM SMS_ObjectContainerItem WHERE InstanceKey='{EscapeWqlValue(modelName)}' AND ObjectType=6000"

            Dim qResults = ExecQuery(query)

            For Each app In qResults
                Dim folderId = app.ContainerNodeID
                Logger.Write($"{My.Resources.Debug_FolderIdForApp} {folderId}")
                Return folderId
            Next

            ' No folder id found
            Logger.Write(My.Resources.Debug_AppNotFoundInSubfolder)
            Return 0 ' Application folder

        Catch ex As Exception
            Logger.Write($"{ex.Message}", Logger.Severity.Errors)
        End Try

        Return -1
    End Function

    ''' <summary>
    ''' Returns the ContainerNodeID of the console folder that holds the object with this instance key
    ''' </summary>
    ''' <returns>ContainerNodeID, 0 for the application folder, -1 on error</returns>
    Public Function GetConsoleFolderIdByInstanceKey(instanceKey As String) As Integer
        Try
            ' The query and result codes are the same as in
            ' GetConsoleFolderIDForApplicationByModelName, with the instance key passed in
            ' directly.
            Dim query = $"SELECT ContainerNodeID FROM SMS_ObjectContainerItem WHERE InstanceKey='{EscapeWqlValue(instanceKey)}' AND ObjectType=6000"

            Dim qResults = ExecQuery(query)

            For Each app In qResults
                Dim folderId = app.ContainerNodeID
                Logger.Write($"{My.Resources.Debug_FolderIdForApp} {folderId}")
                Return folderId
            Next

            ' No folder id found
            Logger.Write(My.Resources.Debug_AppNotFoundInSubfolder)
            Return 0 ' Application folder

        Catch ex As Exception
            Logger.Write($"{ex.Message}", Logger.Severity.Errors)
        End Try

        Return -1
    End Function

#End Region

End Class
