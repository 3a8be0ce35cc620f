Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project/Resources.resx (messages).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("DraviRix.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Err_GetAzureGroupsPermissions() As String
            Get
                Return ResourceManager.GetString("Err_GetAzureGroupsPermissions", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_ApiPermissionMissing() As String
            Get
                Return ResourceManager.GetString("Warning_ApiPermissionMissing", resourceCulture)
            End Get
        End Property

    End Module

End Namespace
