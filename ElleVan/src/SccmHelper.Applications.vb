Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports System.IO
Imports TordeNia
Imports VellaRix

Partial Public Class SccmHelper

#Region "Public"

#Region "GetAppDeploymentTypeModelNameFromAppModelName(string appModelName)"

    ''' <summary>
    ''' Search the first application deployment type from a given application
    ''' </summary>
    ''' <param name="appModelName">The model name</param>
    ''' <returns>A string containing the appDeploymentType ID</returns>
    Public Function GetAppDeploymentTypeModelNameFromAppModelName(ByVal appModelName As String) As String
        ' An empty string is rejected the same way as Nothing. Query failures, unlike this
        ' check, are logged and produce String.Empty.
        If String.IsNullOrEmpty(appModelName) Then
            Throw New ArgumentNullException("appModelName")
        End If
        Try
            Logger.Write($"Searching for application deployment types from app model name: {appModelName}", Logger.Severity.Information)
            ' IsLatest and IsExpired limit results to the current, non-retired revision. Only
            ' the first matching row is returned, and no order is requested.
            Dim appDeploymentTypeQuery = $"SELECT ModelName FROM SMS_DeploymentType WHERE AppModelName='{EscapeWqlValue(appModelName)}' AND IsExpired = 'False' AND IsLatest = 'True'"
            Dim appDeploymentTypeQueryResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(appDeploymentTypeQuery)
            For Each row As WqlResultObject In appDeploymentTypeQueryResults
                Dim ModelName As String = row("ModelName").StringValue
                Logger.Write($"{My.Resources.Debug_ModelName} {ModelName}", Logger.Severity.Information)
                Return ModelName
            Next
        Catch ex As Exception
            Logger.WriteException($"while retreiving ConfigMgr Application deployment type [AppModelName: {appModelName}]", ex)
        End Try
        Return String.Empty
    End Function

#End Region

#Region "GetAppDeploymentTypeID(AppSettings packageFile)"

    ''' <summary>
    ''' Get ConfigMgr Application deployment type id
    ''' </summary>
    ''' <param name="packageFile">The package model</param>
    ''' <returns>A string containing the app deployment id</returns>
    Public Function GetAppDeploymentTypeID(ByVal packageFile As AppSettings) As String
        ' If the package maps to no application, this returns String.Empty, and the next call
        ' throws ArgumentNullException.
        Dim appModelName = GetApplicationModelNameFromPackage(packageFile.PackageID)
        Return GetAppDeploymentTypeModelNameFromAppModelName(appModelName)
    End Function

#End Region

#Region "GetApplicationList()"

    ''' <summary>
    ''' Get the application list
    ''' </summary>
    ''' <returns>A list with the application list</returns>
    Public Function GetApplicationList() As List(Of AppManWrapper)
        Dim applications As List(Of AppManWrapper) = New List(Of AppManWrapper)()
        Try
            Dim applicationListQuery = "SELECT * FROM SMS_ApplicationLatest"
            Dim applicationListResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(applicationListQuery)
            Dim appName = String.Empty
            For Each resultObject As WqlResultObject In applicationListResults
                ' One application that fails to wrap is logged and skipped. The returned list
                ' may be partial but is never Nothing.
                Try
                    ' Resets the name on each row so an error log never shows the previous
                    ' application's name.
                    appName = String.Empty
                    Try
                        appName = resultObject.PropertyList("LocalizedDisplayName")
                    Catch
                        ' ignored
                    End Try
                    Dim resultWrapper As AppManWrapper = AppManWrapper.WrapExisting(resultObject, New ApplicationFactory())
                    applications.Add(resultWrapper)
                Catch ex As Exception
                    Logger.Write($"An error occurred while retreiving a ConfigMgr application [{appName}]: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
                End Try
            Next
        Catch ex As Exception
            Logger.Write($"An error occurred while retreiving ConfigMgr applications: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try
        Return applications
    End Function

#End Region

#Region "DeleteApplication(string modelName)"

    ''' <summary>
    ''' Delete the application
    ''' </summary>
    ''' <param name="modelName">The application model name</param>
    Public Sub DeleteApplication(ByVal modelName As String)
        ' modelName must contain "/", and it is split at the first one. "ScopeA/AppB" gives
        ' scopeId "ScopeA" and nameId "AppB". Without a slash, IndexOf returns -1 and
        ' Substring throws ArgumentOutOfRangeException.
        DeleteApplication(modelName.Substring(0, modelName.IndexOf("/")), modelName.Substring(modelName.IndexOf("/") + 1))
    End Sub

#End Region

#Region "DeleteApplication(string scopeId, string nameId)"

    ''' <summary>
    ''' Delete the application
    ''' </summary>
    ''' <param name="scopeId">Application Scope ID</param>
    ''' <param name="nameId">Application Name ID</param>
    Public Sub DeleteApplication(ByVal scopeId As String, ByVal nameId As String)
        Dim appTitle = GetApplicationTitleFromModelName(scopeId, nameId)
        If String.IsNullOrEmpty(appTitle) Then
            Logger.Write($"Unable to find an application with ScopeId={scopeId} and NameId={nameId}", Logger.Severity.Warning)
            Exit Sub
        End If
        Logger.Write($"Deleting application {appTitle}")
        ' The LIKE pattern scopeId/nameId/% matches the CI_UniqueID of every revision of this
        ' application. Rows come back in ascending CIVersion order.
        Dim appQuery = $"SELECT * FROM SMS_Application WHERE CI_UniqueID LIKE ""{EscapeWqlValue(scopeId)}/{EscapeWqlValue(nameId)}/%"" ORDER BY CIVersion"
        Dim appQueryResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(appQuery)
        Dim contentPath As String = String.Empty
        Dim appDeleted As Integer = 0
        ' As we want to remove the content location, we need to take care of the last version, as it share the content location path with previous versions
        ' We first check that we deploy the Application (and if so we remove the deployments)
        If GetDeploymentCount(scopeId, nameId) > 0 Then
            DeleteDeployments(scopeId, nameId)
        End If
        ' Then we delete all versions of the application
        For Each row As WqlResultObject In appQueryResults
            appDeleted += 1
            ' If it's the last version, we need to retire it to remove the content location
            If row("IsLatest").BooleanValue Then
                Logger.Write($"Retiring latest version of {appTitle}")
                Dim param As New Dictionary(Of String, Object) From {
                    {"Expired", True}
                }
                row.ExecuteMethod("SetIsExpired", param)
                ' Reloads the row after SetIsExpired so that later reads and the wrapper see
                ' the server's state, not the values from the query.
                row.Get()
                Logger.Write($"Latest version of {appTitle} set as retired")
                Try
                    ' Retrieve the content location of the latest version
                    contentPath = DirectCast(DirectCast(DirectCast(AppManWrapper.WrapExisting(row, New ApplicationFactory()), AppManWrapper).InnerAppManObject, Application).DeploymentTypes(0).Installer, ScriptInstaller).Contents(0).Location
                Catch
                    ' Not able to retreive content directory
                End Try
            End If
            ' Delete this version of the application
            row.Delete()
            ' CIVersion is read from the local row after Delete.
            Logger.Write($"{appTitle} content version = {row("CIVersion").StringValue} has been deleted.")
        Next
        ' appDeleted counts rows visited, not confirmed deletions. Zero means the query
        ' matched no revision.
        If appDeleted = 0 Then
            Logger.Write("No application has been deleted.", Logger.Severity.Warning)
            Exit Sub
        End If
        If String.IsNullOrEmpty(contentPath) Then
            Logger.Write("Unable to find the content folder.", Logger.Severity.Warning)
            Exit Sub
        End If
        ' This runs only after every revision has been deleted, because revisions share this
        ' folder. The delete is recursive, and a failure is logged rather than thrown.
        Dim contentDir As New DirectoryInfo(contentPath)
        If contentDir.Exists Then
            Logger.Write($"Deleting content folder: {contentPath}")
            Try
                contentDir.Delete(True)
                Logger.Write($"{appTitle} has been fully removed from ConfigMgr.")
            Catch ex As Exception
                Logger.Write($"An error occurred while deleting the content folder: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
            End Try
        Else
            Logger.Write($"The content folder {contentPath} doesn't exist.", Logger.Severity.Warning)
        End If
    End Sub

#End Region

#Region "GetDeploymentCount(string modelName)"

    ''' <summary>
    ''' Retreive deployment count from a given application model
    ''' </summary>
    ''' <param name="modelName">The application model</param>
    ''' <returns>Retuns an integer value containing the deployment count</returns>
    Public Function GetDeploymentCount(ByVal modelName As String) As Integer
        ' Same split rule as DeleteApplication: the text before the first "/" is the scope and
        ' the rest is the name. A value without "/" throws.
        Return GetDeploymentCount(modelName.Substring(0, modelName.IndexOf("/")), modelName.Substring(modelName.IndexOf("/") + 1))
    End Function

#End Region

#Region "GetDeploymentCount(string scopeId, string NameId)"

    ''' <summary>
    ''' Retreive deployment count from a given application model
    ''' </summary>
    ''' <returns>Returns an integer value containing the deployment count</returns>
    Public Function GetDeploymentCount(ByVal scopeId As String, ByVal NameId As String) As Integer
        ' COUNT over the LIKE pattern counts deployments of every revision. The value is read
        ' from the "Count" property. Integer.Parse throws if it is not numeric.
        Dim query = $"SELECT COUNT(AssignmentID) FROM SMS_ApplicationAssignment WHERE AssignedCI_UniqueID LIKE ""{EscapeWqlValue(scopeId)}/{EscapeWqlValue(NameId)}/%"""
        Dim queryResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)
        For Each row As WqlResultObject In queryResults
            Return Integer.Parse(row.PropertyList("Count"))
        Next
        Return 0
    End Function

#End Region

#Region "GetTaskSequenceCount(string modelName)"

    ''' <summary>
    ''' Get the task sequence count for an application
    ''' </summary>
    ''' <returns>Returns an integer value containing the task sequence count</returns>
    Public Function GetTaskSequenceCount(ByVal modelName As String) As Integer
        ' The model name must exist in SMS_ApplicationLatest. Otherwise
        ' GetApplicationFromModelName returns Nothing and this line throws.
        Return CInt(GetApplicationFromModelName(modelName).InnerResultObject.PropertyList("NumberOfDependentTS"))
    End Function

#End Region

#Region "DeleteDeployments(ref string ScopeId, ref string NameId)"

    ''' <summary>
    ''' Delete application deployment
    ''' </summary>
    ''' <returns>Returns the item count that was deleted</returns>
    Public Function DeleteDeployments(ByRef ScopeId As String, ByRef NameId As String) As Integer
        Dim appTitle = GetApplicationTitleFromModelName(ScopeId, NameId)
        Logger.Write($"Deleting deployments for: {appTitle}")
        ' Check if the application is already deployed
        Dim DeploymentCount = GetDeploymentCount(ScopeId, NameId)
        Logger.Write($"{DeploymentCount} deployments found.")
        Dim deleted As Integer = 0
        ' Delete deployments
        If DeploymentCount > 0 Then
            Dim query = $"SELECT * FROM SMS_ApplicationAssignment WHERE AssignedCI_UniqueID LIKE ""{EscapeWqlValue(ScopeId)}/{EscapeWqlValue(NameId)}/%"""
            Dim queryResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            For Each row As WqlResultObject In queryResults
                ' A failed Delete is logged and the loop moves on. deleted counts only Delete
                ' calls that returned.
                Try
                    row.Delete()
                    deleted += 1
                    ' If the properties cannot be read after Delete, a generic message is
                    ' logged instead.
                    Try
                        ' Only DesiredConfigType "1" is shown as Install. Every other value is
                        ' logged as Uninstall.
                        Dim deploymentIntent = If(row.PropertyList("DesiredConfigType") = "1", "Install", "Uninstall")
                        Dim deploymentCollection = row.PropertyList("CollectionName")
                        Logger.Write($"Deployment to: {deploymentCollection} with intent: {deploymentIntent} has been deleted.")
                    Catch ex As Exception
                        Logger.Write("Deployment deleted.")
                    End Try
                Catch ex As Exception
                    Logger.Write($"An error occurred while deleting a deployment: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
                End Try
            Next
        End If
        Return deleted
    End Function

#End Region

#End Region

#Region "Private"

#Region "GetApplicationFromModelName(ref string modelName)"

    ''' <summary>
    ''' Get application instance from a given model name
    ''' </summary>
    ''' <returns>Returns an AppManWrapper containing the object</returns>
    Private Function GetApplicationFromModelName(ByRef modelName As String) As AppManWrapper
        Dim objRef As WqlResultObject = GetApplicationReferenceFromModelName(modelName)
        If objRef IsNot Nothing Then
            ' Loads the full instance before wrapping, since query rows may lack properties
            ' the wrapper reads.
            objRef.Get()
            ' Create a wrapper that interprets the contents of this object.
            Dim wrapper As AppManWrapper = _
                AppManWrapper.WrapExisting(objRef, New ApplicationFactory)
            Return wrapper
        End If
        ' Callers get Nothing when no latest revision has this model name.
        Return Nothing
    End Function

#End Region

#Region "GetApplicationModelNameFromCIID(string appCIID)"

    ''' <summary>
    ''' Get application instance from ConfigMgr Unique ID
    ''' </summary>
    ''' <returns>A string containing the model name</returns>
    Private Function GetApplicationModelNameFromCIID(ByVal appCIID As String) As String
        Dim applicationQuery = $"SELECT * FROM SMS_Application WHERE CI_ID='{EscapeWqlValue(appCIID)}'"
        Dim applicationQueryResults As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(applicationQuery)
        For Each row As WqlResultObject In applicationQueryResults
            row.Get()
            Dim app As Application = DirectCast(DirectCast(AppManWrapper.WrapExisting(row, New ApplicationFactory()), AppManWrapper).InnerAppManObject,
                                                Application)
            ' Builds "Scope/Name", the same format the DeleteApplication and
            ' GetDeploymentCount overloads split at "/".
            Return $"{app.Scope}/{app.Name}"
        Next
        ' An unmatched CI_ID yields Nothing here, while ConvertApplicationModelNameToCIID
        ' yields String.Empty.
        Return Nothing
    End Function

#End Region

#Region "GetApplicationListFromModelName(string appModelName)"

    ''' <summary>
    ''' Get application model list
    ''' </summary>
    ''' <returns>A list of type AppManWrapper</returns>
    Private Function GetApplicationListFromModelName(ByVal appModelName As String) As List(Of AppManWrapper)
        Dim queryString As String = $"SELECT * FROM SMS_Application WHERE ModelName='{EscapeWqlValue(appModelName)}'"
        Dim queryCollection As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(queryString)
        Dim appWrapperList As List(Of AppManWrapper) = New List(Of AppManWrapper)()
        For Each objRef As WqlResultObject In queryCollection
            ' Each row is loaded in full before wrapping, like GetApplicationFromModelName.
            ' The list holds every revision that has this model name.
            objRef.Get()
            Dim appWrapper As AppManWrapper = _
              AppManWrapper.WrapExisting(objRef, New ApplicationFactory())
            appWrapperList.Add(appWrapper)
        Next
        Return appWrapperList
    End Function

#End Region

#Region "GetApplicationFromCIID(string appCIID)"

    ''' <summary>
    ''' Get application instance from ConfigMgr Unique ID
    ''' </summary>
    ''' <returns>An AppManWrapper containing the application instance</returns>
    Private Function GetApplicationFromCIID(ByVal appCIID As String) As AppManWrapper
        Dim objRef = GetApplicationReferenceFromCIID(appCIID)
        ' When no latest revision has this CI_ID, objRef is Nothing and this call throws.
        objRef.Get()
        Return AppManWrapper.WrapExisting(objRef, New ApplicationFactory())
    End Function

#End Region

#Region "GetApplicationReferenceFromModelName(ref string modelName)"

    ''' <summary>
    ''' Get WqlResultObject from a given application model name
    ''' </summary>
    ''' <returns>The WqlResultObject</returns>
    Private Function GetApplicationReferenceFromModelName(ByRef modelName As String) As WqlResultObject
        Dim appQueryString As String =
                $"SELECT * FROM SMS_ApplicationLatest WHERE ModelName='{EscapeWqlValue(modelName)}'"
        Dim appCollection As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(appQueryString)
        For Each row As WqlResultObject In appCollection
            ' Only the first row is returned. Nothing means no latest revision matched.
            Return row
        Next
        Return Nothing
    End Function

#End Region

#Region "GetApplicationReferenceFromCIID(string appCIID)"

    ''' <summary>
    ''' Get WqlResultObject from the ConfigMgr Unique ID
    ''' </summary>
    ''' <returns>The WqlResultObject</returns>
    Private Function GetApplicationReferenceFromCIID(ByVal appCIID As String) As WqlResultObject
        Dim appQueryString = $"SELECT * FROM SMS_ApplicationLatest WHERE CI_ID='{EscapeWqlValue(appCIID)}'"
        Dim appCollection As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(appQueryString)
        For Each objRef As WqlResultObject In appCollection
            ' Only the first row is returned. Nothing means no latest revision matched.
            Return objRef
        Next
        Return Nothing
    End Function

#End Region

#Region "GetApplicationModelNameFromPackage(string packageID)"

    ''' <summary>
    ''' Get Application CI from a given package
    ''' </summary>
    ''' <returns>A string containing the application model name</returns>
    Private Function GetApplicationModelNameFromPackage(ByVal packageID As String) As String
        Logger.Write($"{My.Resources.Debug_SearchingAppModelName} {packageID}", Logger.Severity.Information)
        ' Only the first ModelName found for the package is used.
        For Each it In ExecQuery($"SELECT ModelName FROM SMS_CIContentPackage WHERE PackageID='{EscapeWqlValue(packageID)}'")
            Dim ModelName = it.ModelName
            Logger.Write($"{My.Resources.Debug_ModelName} {ModelName}", Logger.Severity.Information)
            Return ModelName
        Next
        Logger.Write($"{My.Resources.Debug_NoAppModelNameForPackageID} {packageID}", Logger.Severity.Information)
        ' String.Empty, not Nothing, marks a package with no application.
        Return String.Empty
    End Function

#End Region

#Region "ConvertApplicationModelNameToCIID(ByVal appModelName As String)"

    ''' <summary>
    ''' Convert an application model to a CIID
    ''' </summary>
    ''' <returns>A string containing the application ID</returns>
    Private Function ConvertApplicationModelNameToCIID(ByVal appModelName As String) As String
        Dim queryString As String = $"SELECT CI_ID FROM SMS_ApplicationLatest WHERE ModelName='{EscapeWqlValue(appModelName)}'"
        Dim queryCollection As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(queryString)

        For Each objRef As WqlResultObject In queryCollection
            ' Only the first CI_ID is returned, and String.Empty means no match.
            Return objRef.PropertyList("CI_ID")
        Next
        Return String.Empty
    End Function

#End Region

#Region "EscapeWqlValue(string value)"

    ''' <summary>
    ''' Escape a value placed inside a quoted WQL string
    ''' </summary>
    ''' <returns>The escaped value</returns>
    Private Shared Function EscapeWqlValue(ByVal value As String) As String
        If value Is Nothing Then Return value
        ' Backslashes are escaped first so the backslashes added for quotes are not doubled
        ' again. For example, it's becomes it\'s. Both quote kinds are escaped because the
        ' queries here wrap values in either single or double quotes. Nothing comes back as
        ' Nothing.
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")
    End Function

#End Region

#End Region

End Class
