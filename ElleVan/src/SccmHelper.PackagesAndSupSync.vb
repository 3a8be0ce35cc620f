' Queries and updates the Configuration Manager SMS Provider over WMI for supported Windows
' platforms, content sources matched by UNC path, application content refresh, software update
' point synchronization and update product subscriptions. Path lookups run from GetPackagePaths or
' IsPackageExists into GetPackageInfoByPath. That method builds a WQL LIKE pattern with
' GetQueryFormattedPath and the hostname helpers, then filters the rows by short hostname and
' relative path. Content refresh resolves an application from a package ID, rebuilds each
' deployment type's file list from disk and saves it. Product lookups share GetProductList, which
' WaitForProductToExist polls until a category appears.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Threading
Imports AdminUI.AppManFoundation
Imports AdminUI.WqlQueryEngine
Imports Microsoft.ConfigurationManagement.ApplicationManagement
Imports Microsoft.ConfigurationManagement.AdminConsole.AppManFoundation
Imports Microsoft.ConfigurationManagement.ManagementProvider
Imports PelbeFen.Enums
Imports VellaRix
Imports VellaRix.Logger
Imports TordeNia
Imports TordeNia.ConfigMgr

Partial Public Class SccmHelper

    ''' <summary>
    ''' Retries the class enumeration once after SetupConnection re-establishes the provider
    ''' connection; a second COMException propagates to the caller.
    ''' </summary>
    Private Function GetInstancesOf(query As String)

        Try
            Return SwbemServices.InstancesOf(query)
        Catch ex As COMException
            WriteException($"while performing a WMI query to retrieve instances of an object. Will attempt again after reconnecting to the SMS Provider [Query: {query}]", ex, Logger.Severity.Errors, "")
            SetupConnection()
            Return SwbemServices.InstancesOf(query)
        End Try

    End Function

    Public Function GetWindows10Platforms() As List(Of OSDetails)
        Dim windows10AndHigher = New List(Of OSDetails)

        ' Any failure, whether in the query or in a single row, is swallowed, so callers get a
        ' partial or empty list rather than an exception.
        Try
            Dim query = $"SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT' AND IsSupported='True')"
            Dim platforms = ExecQuery(query)

            For Each platform In platforms
                Try
                    Dim osDetail = New OSDetails With {
                        .MaxVersion = platform.OSMaxVersion,
                        .MinVersion = platform.OSMinVersion,
                        .Name = platform.OSName,
                        .Platform = platform.OSPlatform,
                        .UniqueID = platform.CI_UniqueID
                    }

                    ' Only rows that OSDetails reports as Windows 10 or higher are kept; the rest
                    ' of the "Win NT" supported platforms are dropped.
                    If osDetail.IsWindows10OrHigher Then
                        windows10AndHigher.Add(osDetail)
                    End If
                Catch

                End Try
            Next
        Catch

        End Try

        Return windows10AndHigher
    End Function

    ''' <summary>
    ''' Runs the full content query and filtering, so query errors rethrown by GetPackageInfoByPath
    ''' reach the caller instead of returning False.
    ''' </summary>
    Public Function IsPackageExists(sourceFolder As String) As Boolean
        Dim packagePaths = GetPackagePaths(sourceFolder)
        Return packagePaths.Any
    End Function

    Public Function GetPackageInfoByPath(sourceFolder As String) As List(Of SmsContent)
        Dim packageInfo As New List(Of SmsContent)

        'Get all packages based on wildcard search for source path
        Try
            ' Backslashes are doubled, "[" becomes "[[]" so LIKE treats it literally, and single
            ' quotes are escaped for the WQL string literal. The "%" wildcards from
            ' GetQueryFormattedPath are left intact.
            Dim escapedSourceFolder = GetQueryFormattedPath(sourceFolder).Replace("\", "\\").Replace("[", "[[]").Replace("'", "\'")

            Logger.Write($"Querying SMSProvider for package info based on [SourceFolder: {sourceFolder}] [EscapedSourceFolder: {escapedSourceFolder}]", Logger.Severity.Debug)
            Dim query = $"SELECT ContentId, ContentSource, SecurityKey, ContentType, ContentUniqueID, ContentVersion, ObjectTypeId, RelatedContentID FROM SMS_Content WHERE (ContentSource LIKE '{escapedSourceFolder}%')"
            Dim contentPaths = ExecQuery(query)

            ' Hosts are compared by short name, so "srv01.corp.local" and "srv01" count as the
            ' same server.
            Dim hostname = GetNonFqdnHostname(GetFullHostname(sourceFolder))
            Dim sccmInternalPath = RemoveHostname(sourceFolder)

            For Each path In contentPaths
                Dim obtainedhostname As Object = path.ContentSource
                Dim obtainedNonFqdnHostname = GetNonFqdnHostname(GetFullHostname(obtainedhostname))
                Dim sccmInternalPathCheck As String = RemoveHostname(obtainedhostname)

                Dim discoveredContentSource As String = RemoveHostname(obtainedhostname)
                ' Builds the found path with "\Retained Apps" inserted before its last segment.
                ' For example, "apps\Vendor\App" becomes "apps\Vendor\Retained Apps\App".
                Dim hasRetainedAppsFolder As String = discoveredContentSource.Insert(discoveredContentSource.TrimEnd("\").LastIndexOf("\"), "\Retained Apps")

                ' Aligns the trailing separator with the found path. Because sccmInternalPath
                ' itself is changed, the added "\" stays in place for later rows.
                If sccmInternalPathCheck.EndsWith("\") AndAlso Not sccmInternalPath.EndsWith("\") Then
                    sccmInternalPath += "\"
                End If

                If String.Compare(obtainedNonFqdnHostname, hostname, True) = 0 Then
                    ' A row is skipped only when its path differs from the requested one and the
                    ' requested path is that row's "Retained Apps" copy. Other wildcard matches on
                    ' the same host, including different paths, are still added.
                    If Not String.Compare(sccmInternalPathCheck, sccmInternalPath, True) = 0 AndAlso String.Compare(hasRetainedAppsFolder, sccmInternalPath, True) = 0 Then Continue For
                    'Sccm wrapped content source path
                    Try
                        packageInfo.Add(New SmsContent With {
                            .ContentID = path.ContentId,
                            .ContentSource = path.ContentSource,
                            .SecurityKey = path.SecurityKey,
                            .ContentType = path.ContentType,
                            .ContentUniqueID = path.ContentUniqueID,
                            .ContentVersion = path.ContentVersion,
                            .ObjectTypeId = path.ObjectTypeId,
                            .RelatedContentID = path.RelatedContentID
                        })
                    Catch ex As Exception
                        WriteException("while adding package info to the list", ex, Logger.Severity.Errors, "")
                    End Try
                End If
            Next


        Catch ex As Exception
            WriteException($"while querying the SMSProvider for SMS_Content using source path [{sourceFolder}]", ex, Logger.Severity.Errors, "")
            ' Errors are logged and rethrown, so GetPackagePaths and IsPackageExists fail rather
            ' than returning an empty result.
            Throw
        End Try


        Return packageInfo
    End Function

    Public Function GetPackagePaths(sourceFolder As String) As List(Of String)
        Dim packagePaths = New List(Of String)
        Dim packageInfo = GetPackageInfoByPath(sourceFolder)
        For Each pkg In packageInfo
            packagePaths.Add(pkg.ContentSource)
        Next

        Return packagePaths
    End Function

    ''' <summary>
    ''' The package ID is resolved to its application, and every deployment type is refreshed. The
    ''' returned flag is the result of the last deployment type processed, and it is False when
    ''' there are none or when any step before the loop throws.
    ''' </summary>
    Public Function RefreshPackage(packageID As String) As Boolean
        Dim success = False
        Try
            Dim modelName = GetApplicationModelNameFromPackage(packageID)

            Dim wrapper = GetApplicationFromModelName(modelName)
            Dim dtCollection = DirectCast(wrapper.InnerAppManObject, Application).DeploymentTypes
            For Each dt In dtCollection
                success = DoRefresh(wrapper, dt)
            Next
        Catch ex As Exception
            WriteException("while refreshing package source content", ex, Logger.Severity.Errors, "")
        End Try
        Return success
    End Function

    ''' <summary>
    ''' Rebuilds each content's file list from what is currently on disk under its Location, then
    ''' saves the whole application through Put. Only SmsException is caught here; file system
    ''' errors reach the handler in RefreshPackage.
    ''' </summary>
    Private Function DoRefresh(wrapper As AppManWrapper, dtSelected As DeploymentType) As Boolean

        Try


            For Each content In dtSelected.Installer.Contents
                content.Files.Clear()
                ' Each content gets a fresh "Content_<guid>" ID, so the saved application carries
                ' a new content identity.
                content.Id = $"Content_{Guid.NewGuid}"
                Dim sceContentLocation = content.Location
                ' Start index of names relative to the content folder. For example,
                ' "\\srv\src\App" has 13 characters and no trailing separator, so the index is 14,
                ' and "\\srv\src\App\setup.exe" is recorded as "setup.exe".
                Dim locationIndex = sceContentLocation.Length + If(sceContentLocation.EndsWith(Path.DirectorySeparatorChar), 0, 1)
                For Each contentFile In Directory.GetFiles(sceContentLocation, "*", SearchOption.AllDirectories)
                    Dim fInfo = New FileInfo(contentFile)
                    content.Files.Add(New ContentFile With {
                                        .Name = contentFile.Substring(locationIndex),
                                        .Size = fInfo.Length
                                        })
                Next
                ' Empty directories would not appear in the file list, so each one is added as a
                ' zero-size entry whose name ends with a directory separator.
                For Each folder In Directory.GetDirectories(sceContentLocation, "*", SearchOption.AllDirectories)
                    'buggy, manually have to add empty folders to files...
                    Dim filesInFolder As String()
                    filesInFolder = Directory.GetFiles(folder, "*", SearchOption.TopDirectoryOnly)
                    If filesInFolder.Length = 0 Then
                        content.Files.Add(New ContentFile With {
                                        .Name = $"{folder.Substring(locationIndex)}{Path.DirectorySeparatorChar}",
                                        .Size = 0
                                        })

                    End If
                Next
            Next


            DirectCast(wrapper, IResultObject).Put()
            Return True

        Catch smsEx As SmsException
            Logger.Write($"A failure occurred while attempting to update content for [Deployment Type Name: {dtSelected.Name}] [Deployment Type ID: {dtSelected.Id}]", Logger.Severity.Errors)


        End Try
        Return False

    End Function

    ''' <summary>
    ''' Turns a source folder into a LIKE pattern. The three levels above the folder's parent are
    ''' kept, the two levels between are replaced by "%", and the host is widened to its short name
    ''' plus "%". For example, "\\srv01.corp.local\share\apps\Vendor\Product\App" becomes
    ''' "\\srv01%\share\apps\%\App". If the hostname cannot be extracted, the original host is kept.
    ''' </summary>
    Public Shared Function GetQueryFormattedPath(path As String) As String
        Dim sourceFolderParentsParent = New DirectoryInfo(path)
        Dim pkgSourceParentsParentString = sourceFolderParentsParent.Parent.Parent.Parent.FullName
        Dim pkgSourceFolder = sourceFolderParentsParent.Name

        Try
            Dim serverFqdn = GetFullHostname(path)
            Dim searchString = $"{GetNonFqdnHostname(serverFqdn)}%"
            pkgSourceParentsParentString = pkgSourceParentsParentString.Replace(serverFqdn, searchString)
        Catch
        End Try

        Return System.IO.Path.Combine(pkgSourceParentsParentString, "%", pkgSourceFolder)
    End Function

    ''' <summary>
    ''' Escapes a value for a single-quoted WQL literal. It is also used for product names and
    ''' unique IDs.
    ''' </summary>
    Public Shared Function GetEscapedDpGroup(dpGroup As String) As String
        Return dpGroup.Replace("\", "\\").Replace("'", "\'")
    End Function

    ''' <summary>
    ''' Expects a UNC path. For example, "\\srv01.corp.local\share\x" gives "srv01.corp.local", the
    ''' text between the leading "\\" and the next backslash.
    ''' </summary>
    Public Shared Function GetFullHostname(path As String) As String
        Dim tail = path.Substring(2)
        Dim firstSlash = tail.IndexOf("\")
        Return path.Substring(2, firstSlash)
    End Function

    ''' <summary>
    ''' Cuts at the first period, so "srv01.corp.local" becomes "srv01", and a name without a period
    ''' is returned unchanged.
    ''' </summary>
    Public Shared Function GetNonFqdnHostname(hostname As String) As String
        Dim firstPeriod = hostname.IndexOf(".")
        Dim nonFqdn = New String(hostname)

        If Not firstPeriod = -1 Then
            nonFqdn = hostname.Substring(0, firstPeriod)
        End If

        Return nonFqdn
    End Function

    ''' <summary>
    ''' Returns the UNC path after the host, so "\\srv01.corp.local\share\x" becomes "share\x". This
    ''' lets paths from different spellings of the same server be compared.
    ''' </summary>
    Public Shared Function RemoveHostname(path As String) As String
        Dim tail = path.Substring(2)
        Dim firstSlash = tail.IndexOf("\")
        Return tail.Substring(firstSlash + 1)
    End Function


    Public Function TestSupSyncInProgress() As Boolean
        Dim wmiQuery = "SMS_SUPSyncStatus"

        Dim supSyncs = GetInstancesOf(wmiQuery)

        If supSyncs IsNot Nothing Then
            For Each sup In supSyncs
                Dim supName = sup.WSUSServerName
                Dim supLastSyncStatus = sup.LastSyncState

                ' LastSyncState is parsed into SUPLastSyncState without a catch, so a value the
                ' enum cannot parse throws to the caller.
                Dim syncStatus As SUPLastSyncState = [Enum].Parse(GetType(SUPLastSyncState), supLastSyncStatus)
                Logger.Write($"Identified SUP [Name: {supName}] [LastSyncStatus: {syncStatus}]", Logger.Severity.Debug)

                ' Returns True as soon as any update point is syncing.
                If {SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingInternetFacingWSUSServer,
                    SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingSMSDatabase,
                    SUPLastSyncState.WSUSSynchronizationInProgressPhaseSynchronizingWSUSServer,
                    SUPLastSyncState.WSUSSynchronizationStarted}.Contains(syncStatus) Then
                    Return True
                End If
            Next
        End If

        ' Also reached when the enumeration returns Nothing or no update point is in one of the
        ' four in-progress states.
        Return False

    End Function

    ''' <summary>
    ''' Returns the value from SyncNow, or -1 when getting the class or calling SyncNow throws. The
    ''' flag is passed straight through as the full-sync argument.
    ''' </summary>
    Public Function TriggerSupSyncNow(isFullSync As Boolean) As Integer
        Dim wmiClass = "SMS_SoftwareUpdate"

        Logger.Write(My.Resources.Info_TriggeringSupSync, Logger.Severity.Information)

        Dim triggerStatus = -1

        Try
            Dim smsSoftwareUpdate = GetObject(wmiClass)
            triggerStatus = smsSoftwareUpdate.SyncNow(isFullSync)

            Logger.Write($"{My.Resources.Info_TriggeredSupSync} {triggerStatus.ToString}", Logger.Severity.Information)
        Catch ex As Exception
            Logger.Write($"{My.Resources.Err_TriggeringSupSync} {ex.Message} {GetExceptionTypeFullName(ex)} [{triggerStatus.ToString}]", Logger.Severity.Errors)
        End Try

        Return triggerStatus
    End Function

    Public Function GetProductList(name As String) As List(Of SMSUpdateCategoryInstance)

        Dim productList As New List(Of SMSUpdateCategoryInstance)
        ' Matches the localized name exactly. A Nothing name is queried as an empty string.
        Dim query = $"SELECT CategoryInstanceID, CategoryInstance_UniqueID, CategoryTypeName, LocalizedCategoryInstanceName, IsSubscribed FROM SMS_UpdateCategoryInstance WHERE LocalizedCategoryInstanceName = '{GetEscapedDpGroup(If(name, String.Empty))}'"
        Try
            Dim categories = ExecQuery(query)
            For Each category In categories
                If category Is Nothing Then Continue For

                ' If a category type name does not parse, the exception ends the loop, and the
                ' products collected up to that point are returned.
                Dim categoryTypeName As SmsCategoryTypeName = [Enum].Parse(GetType(SmsCategoryTypeName), category.CategoryTypeName)
                Dim smsUpdateCategory As New SMSUpdateCategoryInstance(category.CategoryInstanceID,
                                                                       category.CategoryInstance_UniqueID,
                                                                       category.LocalizedCategoryInstanceName,
                                                                       categoryTypeName,
                                                                       category.IsSubscribed)
                productList.Add(smsUpdateCategory)
            Next
        Catch ex As Exception
            WriteException($"while querying for product based on name: {name}", ex, Logger.Severity.Errors, "")
        End Try

        Return productList
    End Function

    ''' <summary>
    ''' Updates every category instance with the given unique ID and persists each one through Put_.
    ''' If no row matches, nothing is changed. Errors are logged, not thrown.
    ''' </summary>
    Public Sub SetProductState(uniqueId As String, enabled As Boolean)


        Dim uniqueIdQuery = $"SELECT * FROM SMS_UpdateCategoryInstance WHERE CategoryInstance_UniqueID = '{GetEscapedDpGroup(If(uniqueId, String.Empty))}'"


        Try

            'Need to get the instance for modification
            Dim wmiCategories = ExecQuery(uniqueIdQuery)
            For Each category In wmiCategories
                Dim instanceID = category.CategoryInstanceID
                Dim productName = category.LocalizedCategoryInstanceName
                Dim isEnabled = category.IsSubscribed

                ' The current state is logged as a warning when the category was not yet
                ' subscribed.
                Logger.Write($"Identified Update Category - [Name: {productName}] [Id: {instanceID}] [IsSubscribed: {isEnabled}]", If(isEnabled, Logger.Severity.Information, Logger.Severity.Warning))

                'Modify the value
                category.IsSubscribed = enabled
                category.Put_()

                Logger.Write($"[Name: {productName}] [Id: {instanceID}] Update Category has been {If(enabled, "enabled", "disabled")} in ConfigMgr", Logger.Severity.Information)



            Next

        Catch ex As Exception
            WriteException($"while attempting to {If(enabled, "enable", "disable")} RallaTix update category in ConfigMgr.", ex, Logger.Severity.Errors, "https://docs.example/installation-guides/configmgr/updates")
        End Try

    End Sub

    ''' <summary>
    ''' Sleeps one second before each check and stops once the product is found or after 121 checks,
    ''' about two minutes plus query time. The result is False if the product never appears.
    ''' </summary>
    Public Function WaitForProductToExist(productName As String) As Boolean
        Dim productFound = False
        'Retry for up to 2 minutes, could be dependent on number of updates too
        Dim count = 0
        Do
            Thread.Sleep(1000)
            productFound = TestProductExists(productName)
            count += 1
        Loop Until productFound = True Or count > 120

        Return productFound
    End Function

    Private Function TestProductExists(productName As String) As Boolean
        ' Query errors inside GetProductList are logged and yield an empty list, which counts here
        ' as "not found".
        Return GetProductList(productName).Any
    End Function

End Class
