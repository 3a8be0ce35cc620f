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
                    resourceMan = New Global.System.Resources.ResourceManager("LanviNor.Resources", GetType(Resources).Assembly)
                End If
                Return resourceMan
            End Get
        End Property

        Friend ReadOnly Property Debug_SettingsCopiedTo() As String
            Get
                Return ResourceManager.GetString("Debug_SettingsCopiedTo", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_CopySettingsFile() As String
            Get
                Return ResourceManager.GetString("Err_CopySettingsFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetSearchPatternFromXml() As String
            Get
                Return ResourceManager.GetString("Err_GetSearchPatternFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetUSFormattedTime() As String
            Get
                Return ResourceManager.GetString("Err_GetUSFormattedTime", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_GetXmlFormattedSchedule() As String
            Get
                Return ResourceManager.GetString("Err_GetXmlFormattedSchedule", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetCatalogFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetCatalogFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetCfgMngSync() As String
            Get
                Return ResourceManager.GetString("Err_SetCfgMngSync", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetLocalContentRepository() As String
            Get
                Return ResourceManager.GetString("Err_SetLocalContentRepository", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetMinimumSeverityFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetMinimumSeverityFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetProxyFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetProxyFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetSettingsFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetSettingsFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetShowUpdates() As String
            Get
                Return ResourceManager.GetString("Err_SetShowUpdates", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetSmtpFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetSmtpFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Err_SetTrialCatalogFromXml() As String
            Get
                Return ResourceManager.GetString("Err_SetTrialCatalogFromXml", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Info_SplittingProduct() As String
            Get
                Return ResourceManager.GetString("Info_SplittingProduct", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoInstallableApplicationsInSettings() As String
            Get
                Return ResourceManager.GetString("Warning_NoInstallableApplicationsInSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoIntuneApplicationsInSettings() As String
            Get
                Return ResourceManager.GetString("Warning_NoIntuneApplicationsInSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoIntuneUpdatesInSettings() As String
            Get
                Return ResourceManager.GetString("Warning_NoIntuneUpdatesInSettings", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoSettingsFile() As String
            Get
                Return ResourceManager.GetString("Warning_NoSettingsFile", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoUpdatableApplicationsInSettings1() As String
            Get
                Return ResourceManager.GetString("Warning_NoUpdatableApplicationsInSettings1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_NoUpdatableApplicationsInSettings2() As String
            Get
                Return ResourceManager.GetString("Warning_NoUpdatableApplicationsInSettings2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_SettingsConstructor() As String
            Get
                Return ResourceManager.GetString("Warning_SettingsConstructor", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_UnknownSelfUpdaterAction() As String
            Get
                Return ResourceManager.GetString("Warning_UnknownSelfUpdaterAction", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property Warning_UnknownSettingsVersion() As String
            Get
                Return ResourceManager.GetString("Warning_UnknownSettingsVersion", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
