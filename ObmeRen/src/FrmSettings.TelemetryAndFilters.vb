' Gathers product usage telemetry and manages filtering of the product tree views on the settings
' form. SendTelemetry reads Settings, the customer license, the cloud connection state, WSUS, each
' Intune tenant and the feature toggles into one PublisherUsage, then hands it to the usage
' service. HideShowUnSelected switches a tree view between showing only checked nodes and showing
' the cached full node set. Each filter pass holds a semaphore that LockSlim picks by product
' type, and ReleaseSlim releases it by the same type.
Imports System.Net
Imports System.Threading
Imports SoltaTo
Imports AlroRex
Imports AlroRex.Net
Imports AlroRex.Settings
Imports PelbeFen
Imports VellaRix
Imports TordeNia
Imports TordeNia.Telemetry

#Disable Warning IDE1006 ' Naming Styles

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

#Region "Methods"
    Private Async Function SendTelemetry() As Task
        Try
            Dim proxy As IWebProxy = _proxyFactory.CreateInstance
            Dim uploader As New Uploader(proxy)


            ' The connection state is fetched before the licence check because CloudAttached and
            ' the custom-product counts below depend on it.
            Dim publisherConnection As PublisherConnection = Await _cloudConnectionApiClient.GetConnectionAsync()
            ' With a trial catalog or no valid license ID, nothing is reported at all.
            If Settings.UseTrialCatalog OrElse Not CustomerLicense.HasValidID Then Return
            Dim pubUsage As New PublisherUsage(CustomerLicense.ID)

            ' A version of zero or less leaves the PublisherUsage default in place.
            If Settings.DotNetFrameworkVersion > 0 Then pubUsage.DotNetFrameworkVersion = Settings.DotNetFrameworkVersion
            pubUsage.PreviewBuild = Settings.AllowPreviewBuilds
            pubUsage.AutoUpdate = Not Settings.DisableSelfUpdate
            pubUsage.CloudAttached = publisherConnection.Connected
            pubUsage.ConfigApiAccessible = _configApiAvailable

            ' When an encrypted site ID is present, the ConfigMgr values are recorded against that
            ' ID through setter methods. Otherwise they go into plain properties.
            If Not String.IsNullOrWhiteSpace(Settings.SmsSiteIdEncrypted) Then
                pubUsage.SetConfigMgrApplicationsEnabled(Settings.SmsSiteIdEncrypted, Settings.EnableSccmApplications)
                ' Product counts are reported only while the feature is on, and custom product
                ' counts also need a configured publisher connection.
                If Not Settings.DisableSccmFeature Then
                    pubUsage.SetConfigMgrProductsEnabledSccm(Settings.SmsSiteIdEncrypted, Settings.InstallableApplications.Count)
                    If publisherConnection.IsConfigured Then
                        pubUsage.SetConfigMgrCustomProductsEnabledSccm(Settings.SmsSiteIdEncrypted,
                                                                  Settings.CustomInstallableApplications.Count)
                    End If
                End If
            Else
                pubUsage.ApplicationsEnabled = Settings.EnableSccmApplications
                pubUsage.ProductsEnabledSccm = Settings.InstallableApplications.Count
                pubUsage.CustomProductsEnabledSccm = Settings.CustomInstallableApplications.Count
            End If

            CoreSettings.GetScheduleMethodName(Settings.ScheduleMethod)
            pubUsage.SyncSchedule = Settings.ScheduleMethod
            Dim wsusVersion = "0.0.0.0"
            Try
                If Await _wsusService.IsConnected() Then
                    Dim config = _wsusService.GetWsusConfiguration().Result
                    wsusVersion = config.WsusVersion.ToString()
                End If
                ' If reading the WSUS configuration throws, WsusBuild is never set and the error
                ' is only logged, so the rest of the report still goes out.
                pubUsage.WsusBuild = wsusVersion
            Catch ex As Exception
                Logger.Write($"An error occurred gathering WSUS Build Telemetry: {ex.Message}", Logger.Severity.Errors)
            End Try
            If Not Settings.DisableWsusFeature Then
                pubUsage.ProductsEnabledUpdates = Settings.UpdatableApplications.Count
            End If
            ' These counters are reused across tenants. Every branch below assigns them, so no
            ' tenant inherits the previous tenant's count.
            Dim appsCount As Integer = 0
            Dim customAppCount As Integer = 0
            Dim updateCount As Integer = 0
            Dim customUpdateCount As Integer = 0
            ' Only tenants with ShouldProcess set are reported, and each per-tenant value is keyed
            ' by tenant.Id.
            For Each tenant In Settings.IntuneTenants
                If tenant.ShouldProcess Then
                    pubUsage.SetTenantFriendlyName(tenant.Id, tenant.AuthenticationSettings.FriendlyName)
                    pubUsage.SetTenantIntuneApplicationPublishing(tenant.Id, tenant.EnableApplicationsPublishing)
                    If tenant.EnableApplicationsPublishing Then
                        appsCount = tenant.EnabledApplications.Count
                    Else
                        appsCount = 0  ' if application publishing is disabled, set the application count to zero
                    End If

                    pubUsage.SetTenantProductsEnabledIntuneApplications(tenant.Id, appsCount)

                    ' Custom counts need both publishing enabled and a configured connection. For
                    ' example, publishing enabled with an unconfigured connection reports 0 custom
                    ' apps, even though regular apps are counted.
                    If tenant.EnableApplicationsPublishing AndAlso publisherConnection.IsConfigured Then
                        customAppCount = tenant.EnabledCustomApplications.Count
                    Else
                        customAppCount = 0
                    End If

                    pubUsage.SetTenantCustomProductsEnabledIntuneApplications(tenant.Id, customAppCount)
                    pubUsage.SetTenantIntuneUpdatePublishing(tenant.Id, tenant.EnableUpdatesPublishing)
                    If tenant.EnableUpdatesPublishing Then
                        updateCount = tenant.EnabledUpdates.Count
                    Else
                        updateCount = 0  ' if update publishing is disabled, set the update count to zero
                    End If

                    pubUsage.SetTenantProductsEnabledIntuneUpdates(tenant.Id, updateCount)

                    If tenant.EnableUpdatesPublishing AndAlso publisherConnection.IsConfigured Then
                        customUpdateCount = tenant.EnabledCustomUpdates.Count
                    Else
                        customUpdateCount = 0
                    End If

                    pubUsage.SetTenantCustomProductsEnabledIntuneUpdates(tenant.Id, customUpdateCount)
                    pubUsage.SetTenantIntuneCodeSigning(tenant.Id, tenant.PublishingSettings.SignDetectionScripts)
                End If
            Next tenant

            ' Each feature toggle is recorded by its name with its current enabled state.
            Dim featureEnablementStates = Await _featureManagerService.GetFeatureEnablement()
            For Each featureToggle In featureEnablementStates
                pubUsage.SetFeatureEnablement(featureToggle.Name, featureToggle.IsEnabled)
            Next
            pubUsage.SmtpAlertEnabled = Settings.SendEmailReport
            pubUsage.TeamsWebhookEnabled = Settings.WebhookNotifications
            ' A ProxyMethod of 0 counts as no proxy, and any other value counts as proxy enabled.
            pubUsage.ProxyEnabled = Settings.ProxyMethod <> 0
            ' The send has its own handler, so a failed upload is logged with its own message
            ' instead of the generic reporting error below.
            Try
                Await _usageService.SendUsageAsync(pubUsage)
            Catch ex As Exception
                Logger.WriteException("while reporting usage information", ex, Logger.Severity.Errors, "", False)
            End Try
        Catch e As Exception
            ' Any failure before the send, such as in the connection or feature lookups, ends up
            ' here and no usage is sent.
            Logger.Write($"{My.Resources.Err_ReportingOption} {e.Message}", Logger.Severity.Errors)
        End Try
    End Function

    ''' <summary>
    ''' Filters or unfilters trv according to cb.Checked and keeps the toggle icon, tooltips and
    ''' optional copy button consistent with that state. The semaphore keeps two filter passes on
    ''' the same tree from interleaving.
    ''' </summary>
    Private Async Function HideShowUnSelected(cb As CheckBox, trv As TristateTreeview, productType As Enums.ProductType,
                                              Optional copyButton As Button = Nothing, Optional toolTipBase As String = Nothing) As Task
        Dim lockedSemaphore As SemaphoreSlim = Await LockSlim(productType)
        Try
            SuspendLayout()
            trv.BeginUpdate()
            If cb.Checked Then
                ' The full node set is cached first so the unchecked branch can restore it later.
                CacheUnfilteredNodes(productType)
                'hide all unchecked nodes
                For cnt = trv.Nodes.Count - 1 To 0 Step -1
                    RemoveUncheckedNodes(trv.Nodes(cnt))
                Next

                cb.BackgroundImage = My.Resources.Icon___Show_All
                toolTipFilterUnselected.SetToolTip(cb, My.Resources.toolTipShowAll)
                ' Copying is disabled while the list is filtered, and the tooltip says why,
                ' followed by the caller's base text.
                If copyButton IsNot Nothing Then
                    copyButton.Enabled = False
                    toolTipCopyUpdatableProducts.SetToolTip(copyButton,
                                                                "Copy not available when list is filtered. " & toolTipBase)
                End If
            Else
                'show unchecked nodes
                trv.Nodes.Clear()
                ' The cached full tree replaces the filtered nodes. UpdateNodesState then
                ' recomputes the tristate check marks for the restored nodes.
                trv.Nodes.AddRange(RetrieveUnfilteredNodes(productType))
                trv.UpdateNodesState()

                cb.BackgroundImage = My.Resources.Icon___Show_Selected
                toolTipFilterUnselected.SetToolTip(cb, My.Resources.toolTipFilterUnselected)
                If copyButton IsNot Nothing Then
                    toolTipCopyUpdatableProducts.SetToolTip(copyButton, toolTipBase)
                    copyButton.Enabled = True
                End If
            End If
            trv.EndUpdate()
            ResumeLayout()
        Catch ex As Exception
            Logger.WriteException("while filtering selected nodes", ex, Logger.Severity.Errors, "", False)
        Finally
            ' The semaphore is released by product type whether the pass succeeded or threw.
            ReleaseSlim(productType)
        End Try
    End Function

    ''' <summary>
    ''' ConfigMgr app and custom app types share one semaphore, as do the Intune app pair and the
    ''' Intune update pair. The wait is asynchronous, so the UI thread is not blocked while another
    ''' pass holds the lock.
    ''' </summary>
    Private Async Function LockSlim(productType As Enums.ProductType) As Task(Of SemaphoreSlim)
        Select Case productType
            Case Enums.ProductType.ConfigMgrApp, Enums.ProductType.ConfigMgrCustomApp
                Await _semaphoreSlimConfigMgrTreeview.WaitAsync()
                Return _semaphoreSlimConfigMgrTreeview
            Case Enums.ProductType.IntuneApp, Enums.ProductType.IntuneCustomApp
                Await _semaphoreSlimIntuneAppTreeview.WaitAsync()
                Return _semaphoreSlimIntuneAppTreeview
            Case Enums.ProductType.IntuneUpdate, Enums.ProductType.IntuneCustomUpdate
                Await _semaphoreSlimIntuneUpdateTreeview.WaitAsync()
                Return _semaphoreSlimIntuneUpdateTreeview
        End Select
        ' Any other product type gets Nothing back without waiting.
        Return Nothing
    End Function

#End Region

End Class
End Namespace
