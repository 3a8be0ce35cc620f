Namespace My.Resources

    ''' <summary>
    ''' The strings of My Project/Resources.resx (messages; the button images are not in the first commit).
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    resourceMan = New Global.System.Resources.ResourceManager("ObnoVio.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Err_ConnectingToSccmDb() As String
            Get
                Return ResourceManager.GetString("Err_ConnectingToSccmDb", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ExportToFile() As String
            Get
                Return ResourceManager.GetString("Err_ExportToFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_ScanSCCM() As String
            Get
                Return ResourceManager.GetString("Err_ScanSCCM", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_CollectingData() As String
            Get
                Return ResourceManager.GetString("Info_CollectingData", resourceCulture)
            End Get
        End Property

        ''' <summary>An image the first commit does not hold: Nothing, so the control shows none.</summary>
        Friend ReadOnly Property _Error() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("_Error", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

        ''' <summary>An image the first commit does not hold: Nothing, so the control shows none.</summary>
        Friend ReadOnly Property move_application() As Global.System.Drawing.Bitmap
            Get
                Return CType(ResourceManager.GetObject("move_application", resourceCulture), Global.System.Drawing.Bitmap)
            End Get
        End Property

    End Module

End Namespace
