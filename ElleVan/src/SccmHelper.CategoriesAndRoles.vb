' Wraps Configuration Manager provider operations: subscribing update categories, testing the WMI
' connection, checking and importing administrative roles, creating, listing, finding and deleting
' admin and user categories, repairing an application's exit codes and categories, and reading
' collection member counts. Two query paths are used. ExecQuery and GetObject return late-bound
' objects that are changed and saved with Put_, while category and count lookups go through
' ConnectionManager.QueryProcessor and read IResultObject property lists. Several tests and
' lookups log failures and return a fallback value (False, -1, an empty string, Nothing or 0).
' CreateCategory, DeleteCategory and GetCategory by unique ID throw to the caller instead.
Imports System.Xml
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports VellaRix
Imports PelbeFen

Partial Public Class SccmHelper

    ''' <summary>
    ''' Subscribes every update category whose localized name matches and saves each one with Put_,
    ''' even when it was already subscribed. A previously unsubscribed category is logged as a
    ''' warning before the change. The first failure ends the loop, so categories saved before it
    ''' stay enabled; the error is logged with a manual-setup hint and not rethrown.
    ''' </summary>
    Public Sub EnableProduct(productName As String)
        Dim query As String = $"SELECT * FROM SMS_UpdateCategoryInstance WHERE LocalizedCategoryInstanceName = '{EscapeWql(productName)}'"
        Try
            For Each objInst In ExecQuery(query)
                Dim catInstID = objInst.CategoryInstanceID
                Dim catInstName = objInst.LocalizedCategoryInstanceName
                Dim isSubscribed = objInst.IsSubscribed
                Logger.Write($"Identified Update Category - [Name: {catInstName}] [Id: {catInstID}] [IsSubscribed: {isSubscribed}]", If(isSubscribed, Logger.Severity.Information, Logger.Severity.Warning))
                objInst.IsSubscribed = True
                objInst.Put_()
                Logger.Write($"[Name: {catInstName}] [Id: {catInstID}] Update Category has been enabled in ConfigMgr", Logger.Severity.Information)
            Next
        Catch ex As Exception
            Logger.WriteException("while attempting to enable RallaTix update category in ConfigMgr. Please enable the product manually according to the setup docs.", ex, Logger.Severity.Errors, "https://docs.vendor.example/installation-guides/configmgr/updates")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the exception's type name in square brackets for log lines; if reading the type
    ''' fails, the result is "[]".
    ''' </summary>
    Private Shared Function GetExceptionTypeFullName(ex As Exception) As String
        Dim typeName As String = String.Empty
        Try
            typeName = ex.GetType().FullName
        Catch
        End Try
        Return $"[{typeName}]"
    End Function

    ''' <summary>
    ''' Backslashes are doubled before quotes are escaped so that the backslash added in front of
    ''' each quote is not doubled again. For example, O'Br\x becomes O\'Br\\x. Convert.ToString lets
    ''' any object, including a role name passed as Object, be escaped.
    ''' </summary>
    Private Shared Function EscapeWql(value As Object) As String
        Return Convert.ToString(value).Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' The connection counts as working only when the query returns at least one SMS_Site row. An
    ''' exception is logged and reported as False.
    ''' </summary>
    Public Function TestWmi() As Boolean
        Try
            Return ExecQuery("SELECT * FROM SMS_Site").Count > 0
        Catch ex As Exception
            Logger.WriteException("while testing the WMI layer of SCCM", ex, Logger.Severity.Errors, "")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True on the first matching role row. A query error is logged and then falls through
    ''' to the same "does not exist" path, so callers cannot tell a failed query from a missing
    ''' role.
    ''' </summary>
    Public Function TestAdminRoleExists(roleName As Object) As Boolean
        Logger.Write($"{My.Resources.Info_TestIfRoleExists} {roleName}", Logger.Severity.Information)
        Try
            For Each role In ExecQuery($"SELECT RoleID FROM SMS_Role WHERE RoleName='{EscapeWql(roleName)}'")
                Logger.Write($"{My.Resources.Info_RoleExists} {roleName}", Logger.Severity.Information)
                Return True
            Next
        Catch ex As Exception
            Logger.Write($"{My.Resources.Err_TestIfRoleExists} [{roleName}] {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
        End Try
        Logger.Write($"{My.Resources.Debug_RoleDoesNotExist} {roleName}", Logger.Severity.Debug)
        Return False
    End Function

    ''' <summary>
    ''' Returns the role ID produced by the provider's ImportRole call, or -1 when the import
    ''' throws. The overwrite flag is passed through unchanged.
    ''' </summary>
    Public Function ImportAdminRole(rolesXML As String, overwrite As Boolean) As Integer
        Logger.Write($"{My.Resources.Info_ImportingRole} {overwrite}", Logger.Severity.Information)
        Dim roleID As Integer = -1
        Try
            roleID = CInt(GetObject("SMS_Role").ImportRole(rolesXML, overwrite))
            Logger.Write($"{My.Resources.Info_ImportedRole} {roleID}", Logger.Severity.Information)
        Catch ex As Exception
            Logger.Write($"{My.Resources.Err_ImportingRole} {ex.Message} {GetExceptionTypeFullName(ex)} [{roleID}]", Logger.Severity.Errors)
        End Try
        Return roleID
    End Function

    Public Function GetAdminRoleNameFromXML(roleXML As String) As String
        Try
            Dim doc As New XmlDocument()
            doc.LoadXml(roleXML)
            ' The XPath expects a root SMS_Roles element with an SMS_Role child carrying a
            ' RoleName attribute. If that node is absent, SelectSingleNode yields Nothing and
            ' reading Value throws, which the catch turns into an empty string.
            Return doc.SelectSingleNode("/SMS_Roles/SMS_Role/@RoleName").Value
        Catch ex As Exception
            Logger.Write($"{My.Resources.Err_ExtractingRoleName} {ex.Message} {GetExceptionTypeFullName(ex)}", Logger.Severity.Errors)
            Return String.Empty
        End Try
    End Function

#Region "Admin and User categories"

    ''' <summary>
    ''' Admin categories use the AppCategories type; CreateUserCategory below uses
    ''' CatalogCategories. The Get* wrappers query by the same two type names as strings.
    ''' </summary>
    Public Function CreateAdminCategory(name As String) As SmsCategory
        Return CreateCategory(name, SmsCategory.CategoryType.AppCategories)
    End Function

    Public Function CreateUserCategory(name As String) As SmsCategory
        Return CreateCategory(name, SmsCategory.CategoryType.CatalogCategories)
    End Function

    ''' <summary>
    '''     Creates a new admin console category
    ''' </summary>
    ''' <param name="name">name of the category</param>
    ''' <returns>The created category</returns>
    Private Function CreateCategory(name As String, categoryType As SmsCategory.CategoryType) As SmsCategory
        Dim catNew As Object = GetObject("SMS_CategoryInstance").SpawnInstance_()
        ' The localized-properties object holds the display name and is attached to the category
        ' as a one-element array. LocaleID 0 is the only locale written.
        Dim catNewI18N As Object = GetObject("SMS_Category_LocalizedProperties").SpawnInstance_

        catNewI18N.CategoryInstanceName = name
        catNewI18N.LocaleID = 0

        ' The unique ID combines the type name with a fresh GUID, for example "AppCategories:"
        ' followed by the GUID, so repeated calls with the same name create distinct categories.
        catNew.CategoryInstance_UniqueID = $"{categoryType}:{Guid.NewGuid.ToString}"
        catNew.LocalizedInformation = {catNewI18N}
        catNew.CategoryTypeName = categoryType.ToString

        ' Put_ returns the saved object's path. The numeric ID is taken from the text after the
        ' key marker, so a RelPath of SMS_CategoryInstance.CategoryInstanceID=16777220 yields
        ' "16777220", which Integer.Parse turns into 16777220.
        Dim catNewPath As Object = catNew.Put_()
        Dim idStartIndex As Integer = catNewPath.RelPath.ToString.IndexOf("SMS_CategoryInstance.CategoryInstanceID=")
        Dim instanceID As String = catNewPath.RelPath.ToString.Substring(idStartIndex + "SMS_CategoryInstance.CategoryInstanceID=".Length)

        Return New SmsCategory(name, Integer.Parse(instanceID), catNew.CategoryInstance_UniqueID.ToString)
    End Function

    ''' <summary>
    '''     This method will delete a category
    ''' </summary>
    ''' <param name="instanceID">Id of the category to delete</param>
    Public Sub DeleteCategory(instanceID As String)
        ' Looks the category up by its numeric key path. When the lookup yields Nothing, the
        ' method throws ArgumentOutOfRangeException instead of returning quietly.
        Dim category As Object = GetObject($"SMS_CategoryInstance.CategoryInstanceID={instanceID}")
        If category IsNot Nothing Then
            category.Delete_()
        Else
            Throw New ArgumentOutOfRangeException(NameOf(instanceID))
        End If
    End Sub

    Public Function GetAdminCategories() As IList(Of SmsCategory)
        Return GetCategories("AppCategories")
    End Function

    Public Function GetAdminCategory(categoryName As String) As SmsCategory?
        Return GetCategory(categoryName, "AppCategories")
    End Function

    Public Function GetUserCategories() As IList(Of SmsCategory)
        Return GetCategories("CatalogCategories")
    End Function

    Public Function GetUserCategory(categoryName As String) As SmsCategory?
        Return GetCategory(categoryName, "CatalogCategories")
    End Function

    ''' <summary>
    ''' Returns the first row matching the unique ID. A Nothing ID or no match is logged and raises
    ''' ArgumentOutOfRangeException. UpdateCategories relies on this throw to skip IDs that do not
    ''' resolve to a category.
    ''' </summary>
    Public Function GetCategory(uniqueID As String) As SmsCategory
        If uniqueID IsNot Nothing Then
            Dim query = $"SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryInstance_UniqueID='{EscapeWql(uniqueID)}'"
            Dim objs = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            For Each obj As IResultObject In objs
                Return New SmsCategory(obj.PropertyList("LocalizedCategoryInstanceName"), CType(obj.PropertyList("CategoryInstanceID"), Integer), obj.PropertyList("CategoryInstance_UniqueID"))
            Next
        End If
        Logger.Write($"Cannot retrieve SmsCategory with UniqueID={If(uniqueID, "null")}", Logger.Severity.Errors)
        Throw New ArgumentOutOfRangeException(NameOf(uniqueID))
    End Function

    ''' <summary>
    ''' Collects every category of the given type. An error is logged and the list built so far is
    ''' returned, so the result is never Nothing but may be partial or empty.
    ''' </summary>
    Private Function GetCategories(categoryTypeName As String) As IList(Of SmsCategory)
        Dim result As New List(Of SmsCategory)
        Try
            Dim query = $"SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryTypeName='{categoryTypeName}'"
            Dim objs = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            If objs IsNot Nothing Then
                For Each obj In objs
                    Dim cat As New SmsCategory(obj.PropertyList("LocalizedCategoryInstanceName"), CType(obj.PropertyList("CategoryInstanceID"), Integer), obj.PropertyList("CategoryInstance_UniqueID"))
                    result.Add(cat)
                Next
            End If
        Catch ex As Exception
            Logger.WriteException($"while getting all {categoryTypeName}", ex)
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Matches on both type and localized name and returns the first row. No match or a query error
    ''' is logged as a warning and gives Nothing.
    ''' </summary>
    Private Function GetCategory(categoryName As String, categoryTypeName As String) As SmsCategory?
        Try
            Dim query = $"SELECT LocalizedCategoryInstanceName, CategoryInstanceID, CategoryInstance_UniqueID FROM SMS_CategoryInstance WHERE CategoryTypeName='{EscapeWql(categoryTypeName)}' AND LocalizedCategoryInstanceName='{EscapeWql(categoryName)}'"
            Dim objs = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            If objs IsNot Nothing Then
                For Each obj As IResultObject In objs
                    Return New SmsCategory(obj.PropertyList("LocalizedCategoryInstanceName"), CType(obj.PropertyList("CategoryInstanceID"), Integer), obj.PropertyList("CategoryInstance_UniqueID"))
                Next
            End If
        Catch ex As Exception
            Logger.WriteException($"while getting a category of type {categoryTypeName} with name {categoryName}", ex, Logger.Severity.Errors, "")
        End Try
        Logger.Write($"Unable to find a category with type {categoryTypeName} and name {categoryName}", Logger.Severity.Warning)
        Return Nothing
    End Function

#End Region

#Region "Fix Package Properties"

    ''' <summary>
    ''' Follows package ID to model name to application wrapper, and then to the first deployment
    ''' type's installer. The installer's exit codes are rewritten only when ReturnCodesChanged
    ''' reports a difference.
    ''' </summary>
    Public Sub UpdateReturnCodes(packageID As String, returnCodes As List(Of TordeNia.ReturnCodeEntry))

        Dim modelName As String = GetApplicationModelNameFromPackage(packageID)
        Dim appMgr As AppManWrapper = GetApplicationFromModelName(modelName)
        Dim app As Application = appMgr.InnerAppManObject
        Dim installer = DirectCast(app.DeploymentTypes.First.Installer, ScriptInstaller)
        Dim exitCodes = DirectCast(installer, MsiInstaller.MsiInstaller).ExitCodes

        If ReturnCodesChanged(returnCodes, exitCodes) Then

            Logger.Write("Updating return codes…", Logger.Severity.Information)

            Using enumerator = returnCodes.GetEnumerator()
                While enumerator.MoveNext()
                    Dim returnCode = enumerator.Current
                    Logger.Write($"Setting return code: {returnCode.Code.Value} - Type: {returnCode.Type.GetDescription()}", Logger.Severity.Information)
                End While
            End Using

            ' Replaces the whole exit-code array, so existing codes absent from returnCodes are
            ' dropped. The description is "Customer defined" for customer entries and the vendor
            ' label otherwise.
            DirectCast(installer, MsiInstaller.MsiInstaller).ExitCodes = returnCodes.ConvertAll(Function(rc) New ExitCode With {
                                                            .Code = rc.Code.Value,
                                                            .Class = ResolveExitCodeClass(rc.Type),
                                                            .Description = $"{If(rc.IsCustomerDefined, "Customer", "RallaTix")} defined"
                                                            }).ToArray()

            ' The edited application is assigned back to the wrapper before PutWithRetry so that
            ' the save contains the new exit codes.
            appMgr.InnerAppManObject = app
            appMgr.PutWithRetry()
            Logger.Write("Return codes updated", Logger.Severity.Information)
        End If
    End Sub

    ''' <summary>
    ''' Reports a change when the counts differ or when any requested code is missing from the
    ''' existing exit codes. Only numeric codes are compared, so lists with the same codes but
    ''' different types count as unchanged. For example, requested {0, 3010} against existing {0,
    ''' 1641} gives True.
    ''' </summary>
    Private Function ReturnCodesChanged(returnCodes As IList(Of TordeNia.ReturnCodeEntry), exitCodes As IList(Of ExitCode)) As Boolean
        Dim result As Boolean = False

        If returnCodes.Count <> exitCodes.Count Then
            result = True
        Else
            Using enumerator = returnCodes.GetEnumerator
                While (enumerator.MoveNext())
                    If exitCodes.SingleOrDefault(Function(ec) ec.Code = enumerator.Current.Code.Value) Is Nothing Then
                        result = True
                        Exit While
                    End If
                End While
            End Using
        End If

        Return result
    End Function

    Public Sub UpdateCategories(packageID As String, adminCategoryIDs As List(Of String), userCategoryIDs As List(Of String))

        Dim modelName As String = GetApplicationModelNameFromPackage(packageID)
        Dim appMgr As AppManWrapper = GetApplicationFromModelName(modelName)
        Dim app As Application = appMgr.InnerAppManObject

        Dim ucHasChanged As Boolean = False

        ' Only additions are made; categories the application already has are never removed.
        ' Except also drops duplicate IDs from the requested list.
        Dim ucMissingCatIDs As IEnumerable(Of String) = userCategoryIDs.Except(app.DisplayInfo(0).UserCategories)
        For Each ucMissingCatID In ucMissingCatIDs
            Try
                ' Each missing ID is resolved first. An unknown ID throws inside GetCategory and
                ' is logged and skipped here, so only resolvable IDs are added.
                Dim ucMissingCat As SmsCategory = GetCategory(ucMissingCatID)
                Dim ucMissingCatName As String = ucMissingCat.Name
                Logger.Write($"Adding a missing user category to {app.Title}: {ucMissingCatName}", Logger.Severity.Information)
                ' User categories are added directly to the first display-info entry of the
                ' application object.
                app.DisplayInfo(0).UserCategories.Add(ucMissingCatID)
                ucHasChanged = True
            Catch ex As Exception
                Logger.WriteException("while retrieving an SmsCategory from his ID", ex, Logger.Severity.Errors, "")
            End Try
        Next

        Dim acCatIDs As New List(Of String)
        ' Admin category IDs are gathered first and appended in one assignment below. For example,
        ' wanted {A, B} and current {B, C} gives Except {A}, and CategoryIds becomes {B, C, A}.
        Dim acMissingCatIDs As IEnumerable(Of String) = adminCategoryIDs.Except(appMgr.CategoryIds)
        For Each acMissingCatID In acMissingCatIDs
            Try
                Dim acMissingCat As SmsCategory = GetCategory(acMissingCatID)
                Dim acMissingCatName As String = acMissingCat.Name
                Logger.Write($"Adding a missing admin category to {app.Title}: {acMissingCatName}", Logger.Severity.Information)
                acCatIDs.Add(acMissingCatID)
            Catch ex As Exception
                Logger.WriteException("while retrieving an SmsCategory from his ID", ex, Logger.Severity.Errors, "")
            End Try
        Next

        If acCatIDs.Any Then
            Dim currentCategories As List(Of String) = appMgr.CategoryIds.ToList()
            currentCategories.AddRange(acCatIDs)
            appMgr.CategoryIds = currentCategories.ToArray()
        End If

        ' The application is saved only when at least one user or admin category was actually
        ' added, which avoids a provider write when nothing changed.
        If ucHasChanged OrElse acCatIDs.Any Then
            Logger.Write("Committing changes…", Logger.Severity.Information)

            appMgr.InnerAppManObject = app
            appMgr.PutWithRetry()

            Logger.Write("Changes committed", Logger.Severity.Information)
        End If

    End Sub

#End Region

    ''' <summary>
    ''' A blank or whitespace collection ID falls back to the fixed collection "SMSDM003". The
    ''' MemberCount of the first returned row is parsed; no row or any error leaves the result at 0.
    ''' </summary>
    Public Function GetComputerCount(collectionId As String) As Integer
        Dim count As Integer = 0
        If String.IsNullOrWhiteSpace(collectionId) Then
            collectionId = "SMSDM003"
        End If
        Try
            Dim query = $"SELECT MemberCount from SMS_Collection WHERE CollectionID = '{EscapeWql(collectionId)}'"
            Dim objs = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            For Each obj As IResultObject In objs
                count = Integer.Parse(obj.PropertyList("MemberCount"))
                Exit For
            Next
        Catch ex As Exception
            Logger.WriteException($"while querying the computer count of collectionId {collectionId}.", ex, Logger.Severity.Errors, "")
        End Try
        Return count
    End Function

    ''' <summary>
    ''' Same lookup as GetComputerCount, but always for collection SMS00001. The result is 0 when no
    ''' row is returned or the query fails.
    ''' </summary>
    Public Function GetTotalComputerCount() As Integer
        Dim count As Integer = 0
        Try
            Dim query = "SELECT MemberCount from SMS_Collection WHERE CollectionID = 'SMS00001'"
            Dim objs = ConnectionManager.QueryProcessor.ExecuteQuery(query)
            For Each obj As IResultObject In objs
                count = Integer.Parse(obj.PropertyList("MemberCount"))
                Exit For
            Next
        Catch ex As Exception
            Logger.WriteException("while querying the computer count of collectionId SMS00001.", ex, Logger.Severity.Errors, "")
        End Try
        Return count
    End Function

End Class
