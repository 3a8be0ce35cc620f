Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project/Resources.resx (log and error messages).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ElleVan.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Debug_AppNotFoundInSubfolder() As String
            Get
                Return ResourceManager.GetString("Debug_AppNotFoundInSubfolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ApplicationAlreadyInDestFolder() As String
            Get
                Return ResourceManager.GetString("Debug_ApplicationAlreadyInDestFolder", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ConnectingToServer() As String
            Get
                Return ResourceManager.GetString("Debug_ConnectingToServer", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_FolderIdForApp() As String
            Get
                Return ResourceManager.GetString("Debug_FolderIdForApp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_GetServerVersion() As String
            Get
                Return ResourceManager.GetString("Debug_GetServerVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ModelName() As String
            Get
                Return ResourceManager.GetString("Debug_ModelName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_NoAppModelNameForPackageID() As String
            Get
                Return ResourceManager.GetString("Debug_NoAppModelNameForPackageID", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_ProcessToKill() As String
            Get
                Return ResourceManager.GetString("Debug_ProcessToKill", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_RoleDoesNotExist() As String
            Get
                Return ResourceManager.GetString("Debug_RoleDoesNotExist", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Debug_SearchingAppModelName() As String
            Get
                Return ResourceManager.GetString("Debug_SearchingAppModelName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ExtractingRoleName() As String
            Get
                Return ResourceManager.GetString("Err_ExtractingRoleName", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GettingSccmVersion() As String
            Get
                Return ResourceManager.GetString("Err_GettingSccmVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ImportingRole() As String
            Get
                Return ResourceManager.GetString("Err_ImportingRole", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_InsufficientPermissions() As String
            Get
                Return ResourceManager.GetString("Err_InsufficientPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_NoTitleFilter() As String
            Get
                Return ResourceManager.GetString("Err_NoTitleFilter", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_NoVersionInTitle() As String
            Get
                Return ResourceManager.GetString("Err_NoVersionInTitle", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SccmServicesReturnsNothing() As String
            Get
                Return ResourceManager.GetString("Err_SccmServicesReturnsNothing", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_TestIfRoleExists() As String
            Get
                Return ResourceManager.GetString("Err_TestIfRoleExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_TriggeringSupSync() As String
            Get
                Return ResourceManager.GetString("Err_TriggeringSupSync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ImportedRole() As String
            Get
                Return ResourceManager.GetString("Info_ImportedRole", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_ImportingRole() As String
            Get
                Return ResourceManager.GetString("Info_ImportingRole", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_MovingAppFrom() As String
            Get
                Return ResourceManager.GetString("Info_MovingAppFrom", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_PublishingSccmApp() As String
            Get
                Return ResourceManager.GetString("Info_PublishingSccmApp", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_RoleExists() As String
            Get
                Return ResourceManager.GetString("Info_RoleExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SccmVersion() As String
            Get
                Return ResourceManager.GetString("Info_SccmVersion", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SuccessfullyConnected() As String
            Get
                Return ResourceManager.GetString("Info_SuccessfullyConnected", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_TestIfRoleExists() As String
            Get
                Return ResourceManager.GetString("Info_TestIfRoleExists", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_TriggeredSupSync() As String
            Get
                Return ResourceManager.GetString("Info_TriggeredSupSync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_TriggeringSupSync() As String
            Get
                Return ResourceManager.GetString("Info_TriggeringSupSync", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
