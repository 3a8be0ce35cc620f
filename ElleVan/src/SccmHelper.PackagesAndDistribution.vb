' Manages ConfigMgr packages, applications, console folders, distribution point assignments and
' supported-platform lookups through WMI against the SMS Provider. Most WMI reads go through the
' private ExecQuery and GetObject helpers. On a COMException, those helpers log it, call
' SetupConnection and retry once, and any error on the retry propagates. Application moves and the
' update-package listing use ConnectionManager instead, so they get no retry. Many public methods
' log errors and return an empty or fallback value, but the distribution methods, GetAllDPs and
' GetPackageSourceFolder let exceptions reach the caller, and GetWindowsSupportedPlatforms
' rethrows after logging.
Imports System.IO
Imports VelbeMex.Applications
Imports PelbeFen
Imports PelbeFen.Enums
Imports TorriLor
Imports VellaRix
Imports TordeNia.ConfigMgr
Imports TordeNia
Imports TordeNia.VELVEREN

Partial Public Class SccmHelper

    ''' <summary>
    ''' Looks up a console folder with ObjectType 6000, the same object type
    ''' MoveApplicationByModelName passes to MoveMembers. It returns the first matching name, or an
    ''' empty string when nothing matches or the query fails.
    ''' </summary>
    Public Function GetFolderName(folderID As Integer) As String
        Try
            Dim selectNodeQuery As String =
                    $"SELECT Name FROM SMS_ObjectContainerNode WHERE ContainerNodeID='{folderID}' AND ObjectType=6000"
            Dim containerNodeCol As Object = ExecQuery(selectNodeQuery)

            ' The Return inside the loop means only the first row is used and any further matches
            ' are ignored.
            For Each containerNodeInstance In containerNodeCol
                Dim folderName = containerNodeInstance.Name
                Logger.Write($"The folder name is: {folderName}")
                Return folderName
            Next

            Logger.Write($"Can't find the name of the folder with ID: {folderID}")
        Catch ex As Exception
            Logger.Write($"{ex.Message}", Logger.Severity.Errors)
        End Try
        ' Reached both when no row matched and after a caught exception, so callers cannot tell
        ' "not found" from "query failed".
        Return String.Empty
    End Function

    ''' <summary>
    ''' Resolves the application's model name from the package ID, then delegates the move. A
    ''' failure while resolving the model name is logged here; failures during the move are logged
    ''' inside MoveApplicationByModelName.
    ''' </summary>
    Public Sub MoveApplicationByPackageID(ByRef packageID As String, ByRef destinationFolderPath As String, Optional ByRef sourceFolderID As Integer = 0)
        Try
            Dim modelName As String = GetApplicationModelNameFromPackage(packageID)
            MoveApplicationByModelName(modelName, destinationFolderPath, sourceFolderID)
        Catch ex As Exception
            Logger.Write($"An error occurred while moving the ConfigMgr application to {destinationFolderPath}. {ex.Message} {GetExceptionTypeFullName(ex)}",
                          Logger.Severity.Errors)
        End Try
    End Sub

    Public Sub MoveApplicationByModelName(modelName As String, ByRef destinationFolderPath As String, Optional ByRef sourceFolderID As Integer = 0)
        Try
            ' The path is turned into a container node ID first because MoveMembers works on
            ' folder IDs, not paths.
            Dim destinationFolderID As Integer = GetConsoleFolderId(destinationFolderPath)
            Dim inParams As New Dictionary(Of String, Object)

            ' No move is attempted when the IDs match. For example, with the default source 0 and
            ' a path that resolves to 0, only the already-in-folder message is logged.
            If destinationFolderID <> sourceFolderID Then
                Logger.Write($"{My.Resources.Info_MovingAppFrom} {sourceFolderID} to {destinationFolderID}", Logger.Severity.Information)

                ' MoveMembers takes an array of instance keys, so the single model name is wrapped
                ' in a one-element array.
                Dim InstanceKeyColl(0) As String
                InstanceKeyColl(0) = modelName

                inParams.Add("InstanceKeys", InstanceKeyColl)
                inParams.Add("ContainerNodeID", sourceFolderID)
                inParams.Add("TargetContainerNodeID", destinationFolderID)
                inParams.Add("ObjectType", 6000)

                Dim methodResponse = ConnectionManager.ExecuteMethod("SMS_ObjectContainerItem", "MoveMembers", inParams)
                ' ReturnValue is compared as a string. "0" counts as success; any other value is
                ' logged with its code and no exception is raised.
                Dim responseValue As String = methodResponse.PropertyList("ReturnValue")

                If (responseValue = "0") Then
                    Logger.Write($"Application moved to [{destinationFolderID}] {destinationFolderPath}", Logger.Severity.Information)
                Else
                    Logger.Write($"Failed to move the application to [{destinationFolderPath}], error code:{responseValue}", Logger.Severity.Errors)
                End If
            Else
                Logger.Write($"{My.Resources.Debug_ApplicationAlreadyInDestFolder}")
            End If
        Catch ex As Exception
            Logger.Write($"An error occurred while moving the ConfigMgr application to {destinationFolderPath}. {ex.Message} {GetExceptionTypeFullName(ex)}",
                          Logger.Severity.Errors)
        End Try
    End Sub

    ''' <summary>
    ''' Lists software update deployment packages through ConnectionManager.QueryProcessor rather
    ''' than SwbemServices, so the reconnect-and-retry in ExecQuery does not apply. If the query
    ''' fails, the packages collected so far are still returned.
    ''' </summary>
    Private Function GetDeploymentPackages() As List(Of SmsSoftwareUpdatesPackage)
        Dim deploymentPackages As New List(Of SmsSoftwareUpdatesPackage)

        Try
            Dim query As String = "SELECT Name, PackageID, PkgSourcePath FROM SMS_SoftwareUpdatesPackage"
            Dim SWList As Microsoft.ConfigurationManagement.ManagementProvider.IResultObject =
                    ConnectionManager.QueryProcessor.ExecuteQuery(query)

            If SWList IsNot Nothing Then
                For Each SW As Microsoft.ConfigurationManagement.ManagementProvider.IResultObject In SWList
                    ' Packages with a blank source path are left out with a warning, which also
                    ' keeps them out of the conflict check below.
                    If Not String.IsNullOrWhiteSpace(SW.PropertyList("PkgSourcePath")) Then
                        Dim pkg As New SmsSoftwareUpdatesPackage(SW.PropertyList("PackageID"), SW.PropertyList("Name"), SW.PropertyList("PkgSourcePath"))
                        deploymentPackages.Add(pkg)
                    Else
                        Logger.Write(
                                $"Identified ConfigMgr Deployment Package with an empty PkgSourcePath. This is an invalid package and will be ignored: [Name: {SW.PropertyList("Name")}] [PackageID: {SW.PropertyList("PackageID")}]",
                                Logger.Severity.Warning)
                    End If
                Next
            End If
        Catch ex As Exception
            Logger.WriteException("while getting ConfigMgr deployment packages", ex)
        End Try

        Return deploymentPackages
    End Function

    ''' <summary>
    ''' Determines if any conflicting source paths exist between the given sourcePatch and other pre-existing ConfigMgr deployment package source paths
    ''' </summary>
    ''' <param name="sourcePath">The candidate path to be evaluated</param>
    ''' <returns>Returns a list of SmsSoftwareUpdatesPackage objects, specifically the packages which have an existing path, which conflict with the "sourcePath" argument</returns>
    Public Function GetConflictingConfigMgrSourcePaths(sourcePath As String) As List(Of SmsSoftwareUpdatesPackage)
        Dim deploymentPackages = GetDeploymentPackages()

        'Ensure the path contains the required trailing slash; this will avoid a conflict between similar paths that have a hierarchical relationship
        Dim sourcePathRoot As String = $"{sourcePath.TrimEnd("\"c)}\"

        ' A package conflicts when its path lies under sourcePath or sourcePath lies under it.
        ' With sourcePath "\\srv\pkgs\A": "\\srv\pkgs\A\B" conflicts as a child, "\\srv\pkgs"
        ' conflicts as a parent, and "\\srv\pkgs\AB" does not. The <> check drops only an exact,
        ' case-sensitive match, so "\\srv\pkgs\A\" is still reported.
        Return deploymentPackages.
            Where(Function(p) p.PkgSourcePath <> sourcePath AndAlso
                               (p.PkgSourcePath.StartsWith(sourcePathRoot, StringComparison.InvariantCultureIgnoreCase) OrElse
                                sourcePathRoot.StartsWith(p.PkgSourcePath.Trim, StringComparison.InvariantCultureIgnoreCase))).
            ToList()
    End Function

    ''' <summary>
    ''' Each distribution point returned by GetAllDPs gets a new SMS_DistributionPoint instance
    ''' built from its NALPath and SiteCode and saved with Put_. The relative path of each saved
    ''' instance is collected. Nothing is caught, so an error stops the loop and leaves earlier
    ''' assignments in place.
    ''' </summary>
    Public Function DistributePackageToAllDPs(packageID As String) As List(Of String)
        Dim newDPAssigments As New List(Of String)

        Dim distributionPointColl = GetAllDPs()
        For Each distributionPoint In distributionPointColl
            Dim dpPackage = GetObject("SMS_DistributionPoint").SpawnInstance_()
            dpPackage.PackageID = packageID
            dpPackage.ServerNALPath = distributionPoint.NALPath
            dpPackage.SiteCode = distributionPoint.SiteCode

            Dim dpResponse = dpPackage.Put_()
            newDPAssigments.Add(dpResponse.Relpath)
        Next

        Return newDPAssigments
    End Function

    ''' <summary>
    ''' Each group is re-read by GroupId and AddPackages is called with a one-element array. A
    ''' group's name is returned only when the status is 0; other statuses are skipped silently.
    ''' </summary>
    Public Function DistributePackageToDPGroup(packageID As String, ByRef dpGroupList As List(Of SmsDistributionPointGroup)) As List(Of String)
        Dim newDistributionPoints As New List(Of String)

        For Each dpg In dpGroupList
            Dim dpGroup As Object = ExecQuery($"Select * From SMS_DistributionPointGroup Where GroupId='{dpg.GroupId}'")
            ' Both branches Exit For, so at most one instance per GroupId is processed.
            For Each group In dpGroup
                Dim assignmentStatus As Integer = DirectCast(group.AddPackages(New String() {packageID}), Integer)
                If assignmentStatus <> 0 Then
                    Exit For
                End If

                newDistributionPoints.Add(group.Name)
                Exit For
            Next
        Next

        Return newDistributionPoints
    End Function

    ''' <returns>Returns a list of Sms</returns>
    Public Function GetAllDPGroups() As List(Of SmsDistributionPointGroup)
        ' A row that fails to map is logged and skipped. A failing query returns whatever was
        ' collected, normally an empty list.
        Dim dpGroupList As New List(Of SmsDistributionPointGroup)

        Try
            Dim queryResult = ExecQuery("Select GroupID, Name, Description, MemberCount From SMS_DistributionPointGroup Order By Name")
            For Each dpGroup In queryResult
                Try
                    dpGroupList.Add(New SmsDistributionPointGroup(dpGroup.Name, dpGroup.description, dpGroup.MemberCount, dpGroup.GroupID))
                Catch ex As Exception
                    Logger.WriteException($"while listing DP groups [{dpGroup.GroupID}]", ex)
                End Try
            Next

            Logger.Write($"Found {dpGroupList.Count} DP groups.")
        Catch ex As Exception
            Logger.WriteException("while querying for Sms Distibution Point groups", ex)
        End Try
        Return dpGroupList
    End Function

    ''' <summary>
    ''' Returns the first group matching the escaped name. When nothing matches or the query fails,
    ''' it returns a group built from the name alone, so the result is never Nothing.
    ''' </summary>
    Public Function GetDpGroupByName(name As String) As SmsDistributionPointGroup
        Dim dpgName = GetEscapedDpGroup(name)

        Try
            Dim queryResult As Object = ExecQuery($"Select GroupID, Name From SMS_DistributionPointGroup Where Name = '{dpgName}'")
            For Each q In queryResult
                Return New SmsDistributionPointGroup(q.Name, q.GroupId)
            Next
        Catch ex As Exception
            Logger.WriteException($"while resolving Distribution Point Group based on name of {name}", ex)
        End Try

        Return New SmsDistributionPointGroup(name)
    End Function

    ''' <summary>
    ''' Returns the raw WMI collection of resources holding the distribution point role.
    ''' DistributePackageToAllDPs reads each row's NALPath and SiteCode.
    ''' </summary>
    Public Function GetAllDPs() As Object
        Return ExecQuery("SELECT * FROM SMS_SystemResourceList WHERE RoleName='SMS Distribution Point'")
    End Function

    Public Sub DeleteAllPackages(sourceFolder As String)
        Try
            ' Backslashes are doubled and quotes escaped for WQL, and "[", "%" and "_" become "[[]",
            ' "[%]" and "[_]" so LIKE takes them literally. A package is selected when its source path
            ' is the folder or lies under it, so a sibling folder whose name starts with this one's is
            ' left alone.
            Dim folderPattern As String = sourceFolder.TrimEnd("\"c).Replace("\", "\\").Replace("'", "\'").Replace("[", "[[]").Replace("%", "[%]").Replace("_", "[_]")
            ' For example, "C:\Pkgs\" becomes the pattern "C:\\Pkgs", which matches "C:\Pkgs" and
            ' "C:\Pkgs\App" but not "C:\Pkgs2".
            Dim packageQuery As String = $"SELECT * FROM SMS_Package WHERE (PkgSourcePath LIKE '{folderPattern}' OR PkgSourcePath LIKE '{folderPattern}\\%')"
            Dim packageInstanceColl As Object = ExecQuery(packageQuery)

            ' Each deletion is wrapped on its own so that one failing package does not stop the
            ' rest.
            For Each packageInstance In packageInstanceColl
                Try
                    Dim name = packageInstance.Name
                    packageInstance.Delete_()
                Catch
                    'do nothing
                End Try
            Next
            ' After the packages are removed, every subdirectory of the source folder is deleted
            ' recursively from disk. The folder itself and any files directly inside it are kept.
            Dim fileSourceFolder As DirectoryInfo = New DirectoryInfo(sourceFolder)
            If fileSourceFolder.Exists Then
                For Each SourcePath In fileSourceFolder.GetDirectories()
                    Try
                        SourcePath.Delete(True)
                    Catch
                        'do nothing
                    End Try
                Next
            End If
        Catch
            'do nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads the package through its WMI object path with backslashes and quotes escaped. A failed
    ''' Get returns "Unknown package" instead of throwing.
    ''' </summary>
    Public Function GetPackageName(packageID As String) As String
        Dim package As Object = Nothing
        Dim snippet As String = $"SMS_ContentPackage.PackageID='{packageID?.Replace("\", "\\").Replace("'", "\'")}'"
        Try
            package = GetObject(snippet)
        Catch ex As Exception
            Logger.Write(
                $"An error occurred while querying for the package name: [PackageID: {If(packageID Is Nothing, "null", packageID)}] {ex.Message}",
                Logger.Severity.Errors)
            Return "Unknown package"
        End Try

        ' This late-bound read sits outside the Try, so an error here reaches the caller.
        Return package.Name
    End Function

    ''' <summary>
    ''' Maps the package to its content rows and reads each row's ContentSource. The loop overwrites
    ''' the value each time, so the last row wins, and an empty string comes back when there are no
    ''' rows.
    ''' </summary>
    Public Function GetPackageSourceFolder(packageID As String) As String
        Dim sourceFolder = String.Empty
        Dim query As String = $"SELECT ContentID FROM SMS_PackageToContent WHERE PackageID='{packageID?.Replace("\", "\\").Replace("'", "\'")}'"
        Dim PkgContentCol As Object = ExecQuery(query)
        For Each pkgContent In PkgContentCol
            sourceFolder = GetObject($"SMS_Content.ContentID='{pkgContent.ContentID}'").ContentSource
        Next
        Return sourceFolder
    End Function

    Public Function GetWindowsSupportedPlatforms(architecture As String, osRequirement As OSRequirement, excludeWindows10 As Boolean) As List(Of OSDetails)
        Dim supportedPlatforms As New List(Of OSDetails)

        Try
            Dim requirementFilter As String
            Select Case osRequirement
                Case OSRequirement.Servers
                    requirementFilter = " AND DisplayText LIKE '%Server%'"
                Case OSRequirement.None
                    requirementFilter = ""
                ' Any value other than Servers or None, including Workstations, excludes server
                ' platforms.
                Case Else
                    ' Any value other than Servers or None falls through to here and excludes
                    ' server platforms.
                    requirementFilter = " AND DisplayText NOT LIKE '%Server%'"
            End Select

            ' A blank architecture adds no platform filter. With "x64" and Servers, the WHERE
            ' clause becomes (OSName='Win NT' AND OSPlatform='x64' AND DisplayText LIKE '%Server%'
            ' AND IsSupported='True').
            Dim archFilter As String = If(Not String.IsNullOrWhiteSpace(architecture), $" AND OSPlatform='{architecture.Replace("\", "\\").Replace("'", "\'")}'", "")

            Dim query As String =
                    $"SELECT OSMaxVersion, OSMinVersion, OSName, OSPlatform, CI_UniqueID FROM SMS_SupportedPlatforms WHERE (OSName='Win NT'{archFilter}{requirementFilter} AND IsSupported='True')"

            Dim supportedPlatformList As Object = ExecQuery(query)
            For Each platform In supportedPlatformList
                Try
                    Dim winNt64 As New OSDetails With
                        {
                            .MaxVersion = platform.OSMaxVersion,
                            .MinVersion = platform.OSMinVersion,
                            .Name = platform.OSName,
                            .Platform = platform.OSPlatform,
                            .UniqueID = platform.CI_UniqueID
                        }

                    ' Windows 10 and later are filtered after the query, using OSDetails, rather
                    ' than in WQL.
                    If excludeWindows10 AndAlso winNt64.IsWindows10OrHigher Then
                        Continue For
                    End If

                    ' Only rows whose properties map without error are added; a row that throws is
                    ' skipped silently.
                    supportedPlatforms.Add(winNt64)
                Catch
                    'do nothing
                End Try
            Next
        Catch ex As Exception
            Logger.WriteException("while getting Windows supported platforms", ex)
            ' Unlike most methods here, this one rethrows after logging, so callers must handle a
            ' failed platform query.
            Throw
        End Try

        Return supportedPlatforms
    End Function

    ''' <summary>
    ''' Retries the query exactly once after SetupConnection, and only for a COMException. Other
    ''' exceptions, and any error on the retry, propagate to the caller.
    ''' </summary>
    Private Function ExecQuery(query As String) As Object
        Try
            Return SwbemServices.ExecQuery(query)
        Catch ex As System.Runtime.InteropServices.COMException
            Logger.WriteException($"while executing a WMI query. Will attempt again after reconnecting to the SMS Provider [Query: {query}]", ex)
            SetupConnection()
            Return SwbemServices.ExecQuery(query)
        End Try
    End Function

    ''' <summary>
    ''' Same single reconnect-and-retry as ExecQuery, but for fetching one object by its WMI path.
    ''' </summary>
    Private Function GetObject(query As String) As Object
        Try
            Return SwbemServices.Get(query)
        Catch ex As System.Runtime.InteropServices.COMException
            Logger.WriteException($"while retrieving a WMI object. Will attempt again after reconnecting to the SMS Provider [Query: {query}]", ex)
            SetupConnection()
            Return SwbemServices.Get(query)
        End Try
    End Function

End Class
