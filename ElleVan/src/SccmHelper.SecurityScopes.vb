' Manages Configuration Manager security scopes and application lookups through the SMS provider
' connection held in ConnectionManager. Scope records come from WQL queries on SMS_SecuredCategory
' and are cached in SecurityScopes by RefreshSecurityScopes. GetSecurityScopeMemberships and
' UpdateSecurityScopes refuse to run while that cache is empty, so the refresh must come first.
' UpdateSecurityScopes compares an application's current memberships with a requested set of scope
' IDs, adds the missing ones and, when enforcing, removes the rest. Other members write scope and
' membership instances through late-bound WMI objects, look up package IDs and titles, save
' applications, and rename superseded applications so their titles carry their software version.
Imports System.Collections.Generic
Imports System.Diagnostics.CodeAnalysis
Imports System.IO
Imports System.Linq
Imports System.Xml
Imports System.Xml.XPath
Imports System.Xml.Serialization
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.ApplicationManagement.Extender
Imports Microsoft.ConfigurationManagement.ApplicationManagement.MsiInstaller
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports Microsoft.ConfigurationManagement.ManagementProvider.WqlQueryEngine
Imports VelbeMex.DataAccess
Imports PelbeFen
Imports TorriLor
Imports VellaRix
Imports TordeNia
Imports TordeNia.ConfigMgr
Imports Polly

Partial Public Class SccmHelper

#Region "Private methods"

    Private Function GetConfigMgrProviderMachineName() As String

        ' Reads the provider host from the connection's named values under the key
        ' "ProviderMachineName"; whatever the dictionary holds for that key is returned as is.
        Return ConnectionManager.NamedValueDictionary("ProviderMachineName")
    End Function

    ''' <summary>
    ''' Escapes a value for use inside a quoted WQL literal, and returns Nothing for Nothing.
    ''' Backslashes are doubled first so the backslashes added for quotes are not doubled again; for
    ''' example a\b'c becomes a\\b\'c.
    ''' </summary>
    Private Shared Function EscapeWql(value As String) As String
        If value Is Nothing Then Return Nothing
        Return value.Replace("\", "\\").Replace("'", "\'").Replace("""", "\""")
    End Function

#End Region



    ''' <summary>
    ''' This functions intent is to put back the Software Version to the SCCM App which has been
    ''' removed by a previous release (lesser than 1.2.25).
    ''' This is in a sense, a post-run migration task.
    ''' </summary>
    Public Sub PutbackVersionNumber(contentResolver As ConfigMgrProductContentResolver)

        ' Only superseded contents that have a package ID are visited. The Try sits inside this
        ' loop, so an error skips the remaining tiers of one content but the loop still moves on
        ' to the next one.
        For Each superseded In contentResolver.AppContents.Where(Function(app) app.Superseded AndAlso Not String.IsNullOrEmpty(app.PackageId))

            Try

                For Each tier In GetPackagePaths(superseded.PackageDirectory.FullName)

                    Dim appSettingsPath As String =
                            Path.Combine(tier, "package.xml")

                    ' A tier directory is processed only when it holds package.xml, and then only
                    ' if the settings loaded from it yield a non-blank PackageID.
                    If File.Exists(appSettingsPath) Then

                        Dim tierApp As New AppSettings(tier)

                        If Not String.IsNullOrWhiteSpace(tierApp.PackageID) Then

                            Logger.Write($"Found a superseded application: {tier}", Logger.Severity.Information)

                            ' -NAMEDOBJECT
                            ' Previously, object full name was derived from NamedObject.DefaultScope
                            ' which was not initialized when the NamedObject instance was
                            ' obtained through AppManWrapper.InnerAppManObject
                            NamedObject.DefaultScope = ApplicationFactory.GetAuthoringScope(ConnectionManager)


                            ' Resolves the application in two lookups: package ID to model name,
                            ' then model name to the wrapped application object.
                            Dim appWrapper As AppManWrapper = GetApplicationFromModelName(
                                                                GetApplicationModelNameFromPackage(tierApp.PackageID))

                            Dim app As Application = appWrapper.InnerAppManObject

                            ' String.Contains returns True for an empty string, so an empty
                            ' SoftwareVersion always takes the Else branch. A title that already
                            ' carries the version is also left alone, so running this again does
                            ' not append it twice.
                            If Not app.Title.Contains(app.SoftwareVersion) Then

                                Logger.Write($"Appending software version {app.SoftwareVersion} to {app.Title}", Logger.Severity.Debug)

                                ' For example, a Title of "Tool" with SoftwareVersion "2.1"
                                ' becomes "Tool [v2.1]".
                                Dim newName As String = $"{app.Title} [v{app.SoftwareVersion}]"
                                app.Title = newName
                                appWrapper.InnerAppManObject = app
                                ' The changed Application is assigned back to the wrapper before
                                ' saving, so the save writes the new title.
                                appWrapper.PutWithRetry()

                                Logger.Write($"New application name: {newName}", Logger.Severity.Information)

                            Else
                                Logger.Write($"No need to append the software version to {app.Title}", Logger.Severity.Information)
                            End If

                        End If

                    End If

                Next

            Catch ex As Exception
                Logger.WriteException("while putting back the software version into the App name", ex)
            End Try

        Next

    End Sub

#Region "Security Scopes"

    ''' <summary>
    ''' Creates a new SMS_SecuredCategoryMembership instance and saves it, which links the object to
    ''' the scope. The object type is stored as its integer enum value.
    ''' </summary>
    Public Sub AddObjectToSecurityScope(scopeId As String, objectKey As String, objectType As Enums.ConfigMgrObjectType)

        Dim wmiSecurityScopeMember = GetObject("SMS_SecuredCategoryMembership").SpawnInstance_()
        wmiSecurityScopeMember.CategoryID = scopeId
        wmiSecurityScopeMember.ObjectKey = objectKey
        wmiSecurityScopeMember.ObjectTypeID = CInt(objectType)
        wmiSecurityScopeMember.Put_()
    End Sub

    ''' <summary>
    ''' Saves a new SMS_SecuredCategory and takes its ID from the relative path returned by Put_,
    ''' since the provider assigns the ID on save.
    ''' </summary>
    Public Function CreateSecurityScope(scopeName As Object, scopeDescription As Object) As SmsSecuredCategory

        Dim wmiSecurityScope = GetObject("SMS_SecuredCategory").SpawnInstance_()
        wmiSecurityScope.CategoryName = scopeName
        wmiSecurityScope.CategoryDescription = scopeDescription
        Dim wmiWriteResult As Object = wmiSecurityScope.Put_()
        ' For a path such as SMS_SecuredCategory.CategoryID="id", the text after the prefix is
        ' "id" with its quotes, and the Trim on the next lines strips them to give id.
        Dim startIndex As Integer = wmiWriteResult.RelPath.ToString().IndexOf("SMS_SecuredCategory.CategoryID=")
        Dim scopeId As String = wmiWriteResult.RelPath.ToString().Substring(startIndex + "SMS_SecuredCategory.CategoryID=".Length)
        scopeId = scopeId.Trim(""""c)

        Return New SmsSecuredCategory(scopeId, CStr(scopeName), CStr(scopeDescription))
    End Function

    ''' <summary>
    ''' Fetches the scope by its key path. It throws ArgumentOutOfRangeException when nothing
    ''' matches or when the scope is built in, so only existing custom scopes are deleted.
    ''' </summary>
    Public Sub DeleteSecurityScope(scopeId As Object)

        Dim wmiSecurityScope = GetObject($"SMS_SecuredCategory.CategoryID=""{scopeId}""")

        If wmiSecurityScope Is Nothing Then
            Throw New ArgumentOutOfRangeException(NameOf(scopeId), $"No security scope matches {NameOf(scopeId)}.")
        End If

        If wmiSecurityScope.IsBuiltIn Then
            Throw New ArgumentOutOfRangeException(NameOf(scopeId), "Deleting a built-in security scope is not allowed.")
        End If

        wmiSecurityScope.Delete_()
    End Sub

    ''' <summary>
    ''' Returns every scope except the one whose ID is SMS00ALL. Query errors are logged rather than
    ''' thrown, so a failure yields an empty list, or the rows read before it.
    ''' </summary>
    Public Function GetSecurityScopes() As List(Of SmsSecuredCategory)

        Dim items As New List(Of SmsSecuredCategory)()

        Dim query = $"SELECT CategoryID, CategoryDescription, CategoryName, " &
                    $"NumberOfAdmins, NumberOfObjects " &
                    $"FROM SMS_SecuredCategory " &
                    $"WHERE CategoryID !='SMS00ALL'"

        Try
            Dim results As IResultObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            ' A Nothing result is treated the same as a query with no rows.
            If results Is Nothing Then
                Return items
            End If

            For Each ro As IResultObject In results

                Dim securityScope As SmsSecuredCategory = New SmsSecuredCategory(
                    CStr(ro.PropertyList("CategoryID")),
                    CStr(ro.PropertyList("CategoryName")),
                    CStr(ro.PropertyList("CategoryDescription")),
                    CInt(ro.PropertyList("NumberOfAdmins")),
                    CInt(ro.PropertyList("NumberOfObjects")))

                items.Add(securityScope)
            Next

        Catch ex As Exception
            Logger.WriteException("while getting all security scopes", ex,
                                  kbUrl:="https://docs.example/ui-doc-sms-provider-permissions")
        End Try

        Return items
    End Function

    ''' <summary>
    ''' Returns the first scope whose name matches exactly, or Nothing when there is none; a null
    ''' name throws instead.
    ''' </summary>
    Public Function GetSecurityScopeByName([categoryName] As String) As SmsSecuredCategory?

        If categoryName Is Nothing Then
            Logger.Write($"Cannot retrieve {NameOf(SmsSecuredCategory)} " &
                          $"with {NameOf(categoryName)}=null", Logger.Severity.Errors)
            Throw New ArgumentNullException(NameOf(categoryName))
        End If

        Dim query = $"SELECT CategoryID, CategoryDescription, CategoryName, " &
                    $"NumberOfAdmins, NumberOfObjects " &
                    $"FROM SMS_SecuredCategory " &
                    $"WHERE CategoryName = '{EscapeWql(categoryName)}'"

        Dim results As IResultObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

        For Each ro As IResultObject In results

            Return New SmsSecuredCategory(
                CStr(ro.PropertyList("CategoryID")),
                CStr(ro.PropertyList("CategoryName")),
                CStr(ro.PropertyList("CategoryDescription")),
                CInt(ro.PropertyList("NumberOfAdmins")),
                CInt(ro.PropertyList("NumberOfObjects")))
        Next

        Logger.Write($"Cannot retrieve {NameOf(SmsSecuredCategory)} " &
                          $"with {NameOf(categoryName)}={If(categoryName, "null")}", Logger.Severity.Errors)

        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the by-name lookup, a missing ID throws ArgumentOutOfRangeException after logging
    ''' rather than returning Nothing.
    ''' </summary>
    Public Function GetSecurityScopeById(categoryId As String) As SmsSecuredCategory

        If categoryId Is Nothing Then
            Logger.Write($"Cannot retrieve {NameOf(SmsSecuredCategory)} " &
                          $"with {NameOf(categoryId)}=null", Logger.Severity.Errors)
            Throw New ArgumentNullException(NameOf(categoryId))
        End If

        Dim query = $"SELECT CategoryID, CategoryDescription, CategoryName, " &
                    $"NumberOfAdmins, NumberOfObjects " &
                    $"FROM SMS_SecuredCategory " &
                    $"WHERE CategoryId = '{EscapeWql(categoryId)}'"

        Dim results As IResultObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

        For Each ro As IResultObject In results

            Return New SmsSecuredCategory(
                CStr(ro.PropertyList("CategoryID")),
                CStr(ro.PropertyList("CategoryName")),
                CStr(ro.PropertyList("CategoryDescription")),
                CInt(ro.PropertyList("NumberOfAdmins")),
                CInt(ro.PropertyList("NumberOfObjects")))
        Next

        Logger.Write($"Cannot retrieve {NameOf(SmsSecuredCategory)} " &
                          $"with {NameOf(categoryId)}={If(categoryId, "null")}", Logger.Severity.Errors)

        Throw New ArgumentOutOfRangeException(NameOf(categoryId))
    End Function

    ''' <summary>
    ''' Lists the scopes an object belongs to by querying membership rows and mapping each
    ''' CategoryID back to the cached SecurityScopes entry, which supplies the name and counts.
    ''' </summary>
    Public Function GetSecurityScopeMemberships(objectKey As String, objectType As Enums.ConfigMgrObjectType) As List(Of SmsSecuredCategory)

        If objectKey Is Nothing Then
            Logger.Write($"Cannot retrieve SMS_SecuredCategoryMembership " &
                          $"with {NameOf(objectKey)}=null", Logger.Severity.Errors)
            Throw New ArgumentNullException(NameOf(objectKey))
        End If

        ' The cache is required because the rows hold only IDs. An empty cache throws
        ' EmptyListException, and RefreshSecurityScopes must have run beforehand.
        If (Not SecurityScopes.Any()) Then
            Logger.Write($"Cannot retrieve SMS_SecuredCategoryMembership " &
                            $"with {NameOf(objectKey)}={objectKey} " &
                            $"because the list of known {NameOf(SecurityScopes)} is empty." &
                            $"{NameOf(RefreshSecurityScopes)} should be called prior to {NameOf(GetSecurityScopeMemberships)}", Logger.Severity.Errors)
            Throw New EmptyListException(NameOf(SecurityScopes))
        End If

        Dim items As New List(Of SmsSecuredCategory)()

        Dim query = $"SELECT CategoryID, ObjectKey, ObjectTypeID " &
                    $"FROM SMS_SecuredCategoryMembership " &
                    $"WHERE ObjectKey = '{EscapeWql(objectKey)}' AND ObjectTypeId={CInt(objectType)}"

        Dim results As IResultObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

        For Each ro As IResultObject In results
            ' First throws when a membership names a scope that is not in the cache, such as one
            ' created after the last refresh or the excluded SMS00ALL scope.
            Dim scope As SmsSecuredCategory = SecurityScopes.First(
                Function(content) content.CategoryId = CStr(ro.PropertyList("CategoryID")))
            items.Add(scope)
        Next

        Return items
    End Function

    ''' <summary>
    ''' Applications are keyed by their ModelName, which is read from the wrapper's result object.
    ''' </summary>
    Public Function GetSecurityScopeMemberships(application As AppManWrapper) As List(Of SmsSecuredCategory)

        Dim modelName As String = application.InnerResultObject.PropertyList("ModelName")
        Return GetSecurityScopeMemberships(modelName, Enums.ConfigMgrObjectType.SMS_Application)
    End Function

    ''' <summary>
    ''' Locates the membership by its composite key of category, object key and type ID, and throws
    ''' ArgumentOutOfRangeException if none matches.
    ''' </summary>
    Public Sub RemoveObjectScope(scopeId As String, objectKey As String, objectType As Enums.ConfigMgrObjectType)

        Dim wmiSecurityScopeMember = _
            GetObject($"SMS_SecuredCategoryMembership.CategoryID='{scopeId}',ObjectKey='{objectKey}',ObjectTypeId={CInt(objectType)}")

        If wmiSecurityScopeMember Is Nothing Then
            Throw New ArgumentOutOfRangeException("Unable to find matching scope, object, and object type.")
        End If

        wmiSecurityScopeMember.Delete_()
    End Sub

    ''' <summary>
    ''' Replaces the cache contents in place, so code holding this list sees the new scopes. Because
    ''' GetSecurityScopes swallows errors, a failed query leaves the cache empty.
    ''' </summary>
    Public Sub RefreshSecurityScopes()

        SecurityScopes.Clear()
        SecurityScopes.AddRange(GetSecurityScopes())
    End Sub

    ''' <summary>
    ''' Makes an application's scopes match the requested scope IDs. Missing scopes are always
    ''' added, and scopes outside the set are removed only when enforceScopes is True. For example,
    ''' requested {A, B} and current {B, C} adds A and, when enforcing, removes C.
    ''' </summary>
    Public Sub UpdateSecurityScopes(packageID As String, sccmAppRoleScopeTagIds As List(Of String), enforceScopes As Boolean)

        If packageID Is Nothing Then
            Logger.Write($"Cannot update security scopes for {NameOf(packageID)}=null", Logger.Severity.Errors)
            Throw New ArgumentNullException(NameOf(packageID))
        End If

        If (Not SecurityScopes.Any()) Then
            Logger.Write($"Cannot update Security Scopes for {NameOf(packageID)}={packageID} " &
                            $"because the list of known {NameOf(SecurityScopes)} is empty." &
                            $"{NameOf(RefreshSecurityScopes)} should be called prior to {NameOf(UpdateSecurityScopes)}", Logger.Severity.Errors)
            Throw New EmptyListException(NameOf(SecurityScopes))
        End If

        Dim modelName = GetApplicationModelNameFromPackage(packageID)
        Dim app As Application = GetApplicationFromModelName(modelName).InnerAppManObject

        ' Requested IDs that are not in the cache are silently dropped here. This Where is lazy,
        ' so each later use re-reads the cache.
        Dim scopesToProcess = SecurityScopes.Where(Function(scope) sccmAppRoleScopeTagIds.Contains(scope.CategoryId))

        ' Except relies on SmsSecuredCategory equality; both sides come from the cached list, so a
        ' scope is found when it is the same cached entry.
        Dim missingScopes = GetMissingScopes(modelName, Enums.ConfigMgrObjectType.SMS_Application, scopesToProcess)

        For Each scope In missingScopes
            Logger.Write($"Adding a missing security scope to {app.Title}: {scope.CategoryName}", Logger.Severity.Debug)
            AddObjectToSecurityScope(scope.CategoryId, modelName, Enums.ConfigMgrObjectType.SMS_Application)
        Next

        ' The extra scopes are computed after the additions, which query the memberships again.
        ' The newly added scopes are in the requested set, so they are never seen as extra.
        If enforceScopes Then

            Logger.Write($"Product is configured to enforce selected scopes. Checked for unexpected scopes",
                      Logger.Severity.Information)

            Dim extraScopes As List(Of SmsSecuredCategory) = GetExtraScopes(modelName, Enums.ConfigMgrObjectType.SMS_Application, scopesToProcess)

            If extraScopes.Any() Then
                Logger.Write($"Identified {extraScopes.Count} unneeded scopes and Enforce Scopes is true.", Logger.Severity.Debug)

                For Each scope In extraScopes
                    Logger.Write($"Removing {scope.CategoryName} from {app.Name}", Logger.Severity.Debug)
                    ' Each removal is caught on its own, so one failure is logged and the
                    ' remaining scopes are still removed. A failed addition above is not caught
                    ' and propagates.
                    Try
                        RemoveObjectScope(scope.CategoryId, modelName, Enums.ConfigMgrObjectType.SMS_Application)
                    Catch ex As Exception
                        Logger.WriteException($"while trying to remove scope {scope.CategoryName} from {app.Name}", ex)
                    End Try
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' Current memberships minus the requested scopes, i.e. scopes the object has but should not.
    ''' </summary>
    Private Function GetExtraScopes(modelName As String, objectType As Enums.ConfigMgrObjectType, scopesToProcess As IEnumerable(Of SmsSecuredCategory)) As List(Of SmsSecuredCategory)

        Dim objectScopes = GetSecurityScopeMemberships(modelName, objectType)
        Dim extraScopes = objectScopes.Except(scopesToProcess)

        Return extraScopes.ToList()
    End Function
    ''' <summary>
    ''' Requested scopes minus current memberships, i.e. scopes still to be added.
    ''' </summary>
    Private Function GetMissingScopes(modelName As String, objectType As Enums.ConfigMgrObjectType, scopesToProcess As IEnumerable(Of SmsSecuredCategory)) As List(Of SmsSecuredCategory)

        Dim objectScopes = GetSecurityScopeMemberships(modelName, objectType)
        Dim missingScopes = scopesToProcess.Except(objectScopes)

        Return missingScopes.ToList()
    End Function

#End Region

    ''' <summary>
    ''' Passes the SmsApplication's featured flag and admin categories to the general overload and
    ''' casts the returned PackageID to String.
    ''' </summary>
    Private Function Store(appObject As Application, smsApp As SmsApplication) As String
        Return CType(Store(appObject, smsApp.IsFeatured, smsApp.AdminCategories.ToArray()), String)
    End Function

    ''' <summary>
    ''' Saves the application through a new wrapper and returns its PackageID. Categories are set
    ''' only when the array is non-empty, and the Boolean is stored as 1 or 0.
    ''' </summary>
    Private Function Store(appObject As Application, isFeatured As Boolean, adminCategories As String()) As Object

        Dim factory As ApplicationFactory = New ApplicationFactory
        Dim wrapper As AppManWrapper = AppManWrapper.Create(ConnectionManager, factory)
        If Not adminCategories Is Nothing AndAlso adminCategories.Length > 0 Then
            wrapper.CategoryIds = adminCategories
        End If
        wrapper.InnerAppManObject = appObject
        wrapper.Featured = If(isFeatured, 1, 0)
        wrapper.PutWithRetry()
        ' Reloads the saved object so that the PackageID read on the next line reflects the stored
        ' instance.
        wrapper.InnerResultObject.Get()
        Return wrapper.InnerResultObject.PropertyList("PackageID")
    End Function

    ''' <summary>
    ''' Returns the PackageID of the first content-info row for the model name. An empty string
    ''' stands for no rows, a Nothing result or a logged error.
    ''' </summary>
    Private Function GetApplicationPackageID(modelName As String, ByRef connectionMng As WqlConnectionManager) As String

        Try

            Dim query As String = $"SELECT PackageID FROM SMS_ObjectContentInfo WHERE ObjectID='{EscapeWql(modelName)}'"

            Dim results As IResultObject = connectionMng.QueryProcessor.ExecuteQuery(query)

            If results Is Nothing Then
                Return String.Empty
            End If

            For Each ro As IResultObject In results

                Return ro.PropertyList("PackageID").ToString()
            Next

        Catch ex As Exception
            Logger.WriteException($"while getting package ID for: {modelName}", ex)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Matches CI_UniqueID values that begin with scopeId/nameId/, whatever follows the last slash,
    ''' and returns the first row's display name. It returns an empty string when nothing matches or
    ''' an error is logged.
    ''' </summary>
    Public Function GetApplicationTitleFromModelName(ByRef scopeId As String, ByRef nameId As String) As String

        Try

            ' The LIKE literal is double-quoted, so EscapeWql's escaping of double quotes is what
            ' keeps the inputs inside it.
            Dim query As String = $"SELECT LocalizedDisplayName FROM SMS_ApplicationLatest WHERE CI_UniqueID LIKE ""{EscapeWql(scopeId)}/{EscapeWql(nameId)}/%"""
            Dim results As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            For Each wqlQueryResultObject As WqlResultObject In results
                Return wqlQueryResultObject("LocalizedDisplayName").StringValue
            Next

        Catch ex As Exception
            Logger.Write($"An error occurred while retreiving ConfigMgr application title: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        Return String.Empty
    End Function

    ''' <summary>
    ''' Looks up the display name by CI_ID and returns the first row's value, or an empty string
    ''' when there is no row or an error was logged.
    ''' </summary>
    Public Function GetApplicationTitleFromCIID(ByRef appCIID As String) As String

        Try

            Dim query As String = $"SELECT LocalizedDisplayName FROM SMS_ApplicationLatest WHERE CI_ID='{EscapeWql(appCIID)}'"
            Dim results As WqlQueryResultsObject = ConnectionManager.QueryProcessor.ExecuteQuery(query)

            For Each wqlQueryResultObject As WqlResultObject In results
                Return wqlQueryResultObject("LocalizedDisplayName").StringValue
            Next

        Catch ex As Exception
            Logger.Write($"An error occurred while retreiving ConfigMgr application title: {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try

        Return String.Empty
    End Function

End Class
