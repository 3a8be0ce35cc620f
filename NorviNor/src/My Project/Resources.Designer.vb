Namespace My.Resources
    ''' <summary>
    ''' The strings of My Project/Resources.resx that this project's files use.
    ''' </summary>
    Friend Module Resources
        Private ReadOnly _resourceManager As New Global.System.Resources.ResourceManager("My.Resources", GetType(Resources).Assembly)

        Private Function GetString(name As String) As String
            Return _resourceManager.GetString(name, Global.System.Globalization.CultureInfo.CurrentUICulture)
        End Function

        Friend ReadOnly Property Err_RegKeyNotFound As String
            Get
                Return GetString(NameOf(Err_RegKeyNotFound))
            End Get
        End Property

        Friend ReadOnly Property Err_SupSyncFail As String
            Get
                Return GetString(NameOf(Err_SupSyncFail))
            End Get
        End Property

        Friend ReadOnly Property Err_UpdatingCommandLine As String
            Get
                Return GetString(NameOf(Err_UpdatingCommandLine))
            End Get
        End Property

        Friend ReadOnly Property Info_SupSyncSuccess As String
            Get
                Return GetString(NameOf(Info_SupSyncSuccess))
            End Get
        End Property

        Friend ReadOnly Property Info_SyncFileCreated As String
            Get
                Return GetString(NameOf(Info_SyncFileCreated))
            End Get
        End Property

        Friend ReadOnly Property Info_SyncFilePath As String
            Get
                Return GetString(NameOf(Info_SyncFilePath))
            End Get
        End Property

        Friend ReadOnly Property Warning_CantFindSmsInstallationDirectory As String
            Get
                Return GetString(NameOf(Warning_CantFindSmsInstallationDirectory))
            End Get
        End Property

        Friend ReadOnly Property Warning_SyncFileAlreadyExists As String
            Get
                Return GetString(NameOf(Warning_SyncFileAlreadyExists))
            End Get
        End Property
    End Module
End Namespace
