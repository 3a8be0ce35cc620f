Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project/Resources.resx (log messages).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("CydeVex.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Err_GetProduct() As String
            Get
                Return ResourceManager.GetString("Err_GetProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetSupportedProductsGeneral() As String
            Get
                Return ResourceManager.GetString("Err_GetSupportedProductsGeneral", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetSupportedProductsNode() As String
            Get
                Return ResourceManager.GetString("Err_GetSupportedProductsNode", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetVendor() As String
            Get
                Return ResourceManager.GetString("Err_GetVendor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetSettingsFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetSettingsFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_UnknownSelfUpdaterAction() As String
            Get
                Return ResourceManager.GetString("Warning_UnknownSelfUpdaterAction", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
