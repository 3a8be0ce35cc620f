' Manages the service and subscription part of the settings form. RestartService drives the
' Windows service through ServiceController and calls DisplayServiceStatus between steps so the
' form shows each transitional state. DisplayLicenseStatus maps the customer license's
' subscription level and validation failure to a status image, a label and at most one warning
' dialog. When nothing before it throws, it finishes by calling DisplayUsageStatistics, which gets
' the last sync time from the local machine registry through GetLastSyncDate. Two small helpers
' map the selected tab to a product type and a tree node's tag to a package source.
Imports System.Globalization
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports AlroRex
Imports AlroRex.Services.Interfaces
Imports AlroRex.Settings
Imports AlroRex.UI.Services
Imports IxnoVik
Imports PelbeFen
Imports PelbeFen.Enums
Imports TorriLor
Imports VellaRix
Imports TordeNia.Licensing
Imports My.Resources

Namespace ObmeRen
Partial Public Class FrmSettings
    Inherits System.Windows.Forms.Form

#Region "Constants"

#End Region

#Region "Private Fields"

#End Region

#Region "Controls"

#End Region

#Region "Service"

    ''' <summary>
    ''' Brings the service back to Running from whichever of four states it is in: Running,
    ''' StartPending, Stopped or StopPending. Any other status, such as Paused, matches no case and
    ''' nothing happens. Every failure, including a wait that runs past the timeout, ends in the
    ''' single catch and is shown as an error dialog.
    ''' </summary>
    Private Sub RestartService()
        Try
            Logger.Write(Resources.Info_RestartingService, Logger.Severity.Information)

            Dim sr = New ServiceController(_serviceName)
            ' The same five-second limit applies to each WaitForStatus call separately. A run that
            ' stops and starts can therefore wait up to ten seconds, and WaitForStatus throws once
            ' a limit is passed.
            Dim timeout = TimeSpan.FromSeconds(5)

            ' Status is read once, when the controller is created. The branch is chosen from that
            ' snapshot, not from a fresh query.
            Select Case sr.Status
                Case ServiceControllerStatus.Running
                    Logger.Write(Resources.Info_StoppingService, Logger.Severity.Information)
                    DisplayServiceStatus()
                    ' Stop must reach Stopped before Start is called, because starting a service
                    ' that has not finished stopping fails.
                    sr.Stop()
                    sr.WaitForStatus(ServiceControllerStatus.Stopped, timeout)
                    DisplayServiceStatus()
                    Logger.Write(Resources.Info_ServiceStopped, Logger.Severity.Information)

                    ' Only the Running branch passes the custom products argument. The other
                    ' branches start the service with no arguments even when
                    ' CustomSupportedProducts is set.
                    If Not String.IsNullOrWhiteSpace(CustomSupportedProducts) AndAlso IO.File.Exists(CustomSupportedProducts) Then
                        Logger.Write($"Starting service with custom supportedProducts.xml= {CustomSupportedProducts}", Logger.Severity.Information)
                        sr.Start({$"""SupportedProducts={CustomSupportedProducts}"""})
                    Else
                        sr.Start()
                    End If

                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Running, timeout)
                    Logger.Write(Resources.Info_ServiceStarted, Logger.Severity.Information)
                    DisplayServiceStatus()

                ' A pending start is allowed to finish first, because Stop cannot be sent while
                ' the service is still starting. Then a full stop and start follows.
                Case ServiceControllerStatus.StartPending
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Running, timeout)
                    DisplayServiceStatus()
                    Logger.Write(Resources.Info_StoppingService, Logger.Severity.Information)
                    sr.Stop()
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Stopped, timeout)
                    DisplayServiceStatus()
                    Logger.Write(Resources.Info_ServiceStopped, Logger.Severity.Information)
                    sr.Start()
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Running, timeout)
                    Logger.Write(Resources.Info_ServiceStarted, Logger.Severity.Information)
                    DisplayServiceStatus()

                Case ServiceControllerStatus.Stopped
                    DisplayServiceStatus()
                    sr.Start()
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Running, timeout)
                    Logger.Write(Resources.Info_ServiceStarted, Logger.Severity.Information)
                    DisplayServiceStatus()

                ' A pending stop is awaited rather than stopped again, and then the service is
                ' started.
                Case ServiceControllerStatus.StopPending
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Stopped, timeout)
                    DisplayServiceStatus()
                    Logger.Write(Resources.Info_ServiceStopped, Logger.Severity.Information)
                    sr.Start()
                    DisplayServiceStatus()
                    sr.WaitForStatus(ServiceControllerStatus.Running, timeout)
                    Logger.Write(Resources.Info_ServiceStarted, Logger.Severity.Information)
                    DisplayServiceStatus()
            End Select
        Catch ex As Exception
            _messageDialogService.ShowError($"An error occurred while restarting the service: {ex.Message}", "Error", MessageDialogButton.OK)
        End Try
    End Sub

#End Region

#Region "License"

    ''' <summary>
    ''' Picks an image and label text from CustomerLicense and may show one warning dialog. Every
    ''' exception is caught and dropped, so the form keeps whatever was already set, and the
    ''' statistics are not refreshed when an exception is raised before the last step.
    ''' </summary>
    Private Sub DisplayLicenseStatus()
        Try
            ' The link is hidden up front so that only the At_Risk case can show it. Otherwise it
            ' would keep its state from an earlier call.
            LnkLblSuspended.Visible = False

            ' With no license, or when the license server could not be reached, the text depends
            ' on the key box. A blank key gives the empty-status text and a typed key gives the
            ' not-tested text.
            If CustomerLicense Is Nothing OrElse CustomerLicense.FailedReason = LicenseValidationFailureTypes.License_Server_Unreachable Then
                pctBxLicenseStatus.BackgroundImage = My.Resources.EmptyOrUnkown_Catalog_Expiration
                lblLicenseStatus.Text = If(String.IsNullOrWhiteSpace(txtBxLicenseKey.Text), License_StatusEmpty, License_StatusNotTested)
            Else
                ' A trial subscription shows the active image whatever FailedReason holds. The
                ' failure cases below apply only to other levels.
                Select Case CustomerLicense.SubscriptionLevel
                    Case FeatureLevel.TRIAL
                        pctBxLicenseStatus.BackgroundImage = My.Resources.Active_Catalog
                        lblLicenseStatus.Text = License_StatusTrial
                    Case Else
                        'Variables
                        Dim companyName = CustomerLicense.CompanyName
                        Dim expirationDate = CustomerLicense.ExpirationDate.ToShortDateString
                        Dim remainingDays = CustomerLicense.RemainingDays

                        Select Case CustomerLicense.FailedReason
                            Case LicenseValidationFailureTypes.Expired
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expired_Catalog
                                lblLicenseStatus.Text = CustomerLicense.GetStatusDescription()
                            Case LicenseValidationFailureTypes.Invalid_ID
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expired_Catalog
                                lblLicenseStatus.Text = CustomerLicense.GetStatusDescription()
                                ' _connectivityErrorShown is shared by four cases: Invalid_ID,
                                ' Suspended, Not_Subscribed and Expired_Or_Suspended. While it
                                ' stays set, none of them shows a dialog again, even if the
                                ' failure type changes, so repeated refreshes raise at most one
                                ' warning.
                                If Not _connectivityErrorShown Then
                                    _connectivityErrorShown = True
                                    _messageDialogService.ShowWarning(Warning_LicenceInvalidID, "Subscription Validation Failed", MessageDialogButton.OK, "https://rallatix.com/ui-doc-license-activation")
                                End If
                            Case LicenseValidationFailureTypes.Suspended
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expired_Catalog
                                Dim errorDesc = CustomerLicense.GetStatusDescription()
                                lblLicenseStatus.Text = errorDesc
                                ' A failing dialog is ignored here so the label and image already
                                ' set are kept, and the outer flow still reaches
                                ' DisplayUsageStatistics.
                                Try
                                    If Not _connectivityErrorShown Then
                                        _connectivityErrorShown = True
                                        _messageDialogService.ShowWarning($"{errorDesc}{vbNewLine}{vbNewLine}{License_RequestAQuote}", "Subscription Validation Failed", MessageDialogButton.OK, "https://rallatix.com/quote")
                                    End If
                                Catch
                                End Try
                            Case LicenseValidationFailureTypes.Not_Subscribed
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expired_Catalog
                                lblLicenseStatus.Text = CustomerLicense.GetStatusDescription()
                                Try
                                    If Not _connectivityErrorShown Then
                                        _connectivityErrorShown = True
                                        _messageDialogService.ShowWarning(Warning_LicenceIssue, "Subscription Validation Failed", MessageDialogButton.OK, "https://rallatix.com/request-quote")
                                    End If
                                Catch
                                End Try
                            Case LicenseValidationFailureTypes.Expired_Or_Suspended
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expired_Catalog
                                Dim errorDesc = CustomerLicense.GetStatusDescription()
                                lblLicenseStatus.Text = errorDesc
                                Try
                                    If Not _connectivityErrorShown Then
                                        _connectivityErrorShown = True
                                        _messageDialogService.ShowWarning($"{errorDesc}{vbNewLine}{vbNewLine}{License_RequestAQuote}", "Subscription Validation Failed", MessageDialogButton.OK, "https://rallatix.com/quote")
                                    End If
                                Catch
                                End Try
                            Case LicenseValidationFailureTypes.At_Risk
                                ' IIf evaluates both resources before choosing one. With 12
                                ' remaining days the expiring-soon image is shown; with 45 days
                                ' the at-risk image is shown.
                                pctBxLicenseStatus.BackgroundImage = CType(IIf(remainingDays <= 30, My.Resources.Expiring_Within_30_Days, My.Resources.subscription_at_risk), Bitmap)
                                lblLicenseStatus.Text = $"Licensed to {CustomerLicense.CompanyName}"
                                LnkLblSuspended.Text = "At-risk of suspension"
                                LnkLblSuspended.Visible = True
                            Case LicenseValidationFailureTypes.None
                                ' The 30-day boundary is inclusive. Exactly 30 remaining days
                                ' shows the expiring-soon image, and 31 shows the active image.
                                pctBxLicenseStatus.BackgroundImage = CType(IIf(remainingDays <= 30, My.Resources.Expiring_Within_30_Days, My.Resources.Active_Catalog), Bitmap)
                                lblLicenseStatus.Text = $"Licensed to {CustomerLicense.CompanyName}"
                            Case LicenseValidationFailureTypes.Unknown
                                pctBxLicenseStatus.BackgroundImage = My.Resources.Expiring_Within_30_Days
                                lblLicenseStatus.Text = License_StatusNotTested
                            ' Any failure type not listed above is shown the same way as a missing
                            ' license.
                            Case Else
                                pctBxLicenseStatus.BackgroundImage = My.Resources.EmptyOrUnkown_Catalog_Expiration
                                lblLicenseStatus.Text = License_StatusEmpty
                        End Select
                End Select
            End If

            DisplayUsageStatistics()
        Catch
        End Try
    End Sub

#End Region

#Region "Create Apps in SCCM"

    ''' <summary>
    ''' The button gets the highlighting colour only when all four hold: validation is enabled, the
    ''' feature is not disabled, the checkbox is ticked, and the service is not both connected with
    ''' a package source folder set. In every other case it gets the normal colour. Because OrElse
    ''' short-circuits, IsConnected is called only when the first three tests are all False. The
    ''' returned value is the same flag that chose the colour.
    ''' </summary>
    Private Function CheckIfOptionsButtonsNeedHighlight() As Boolean
        Dim needsHighlight As Boolean = IsSettingValidationDisabled OrElse Settings.DisableSccmFeature OrElse Not chkBxCreateSccmApps.Checked OrElse (_configMgrService.IsConnected() AndAlso Settings.PackageSourceFolder IsNot Nothing)
        btnShowBaseInstallOptions.BackColor = CType(IIf(needsHighlight, _buttonNormalColor, _highlightingColor), Color)
        Return needsHighlight
    End Function

#End Region

#Region "Stats"

    ''' <summary>
    ''' Statistics are filled only when the license exists and has a non-blank ID. Otherwise every
    ''' label is cleared, so values from an earlier license are never left on screen.
    ''' </summary>
    Private Sub DisplayUsageStatistics()

        If CustomerLicense IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(CustomerLicense.ID) Then
            ' The "0,0" format inserts the current culture's group separator, so 1200 is shown as
            ' 1,200 with an English separator.
            LblPublishedAppCount.Text = CustomerLicense.PublishedApplicationCount.ToString("0,0")
            LblPublishedUpdateCount.Text = CustomerLicense.PublishedUpdateCount.ToString("0,0")
            LblPublishedCveCount.Text = CustomerLicense.PublishedCveCount.ToString("0,0")
            ' CloudConnected is shown as "Cloud". Other levels have underscores replaced by spaces,
            ' so Enterprise_Plus becomes "Enterprise Plus".
            Dim subLevel As String = If(CustomerLicense.SubscriptionLevel = FeatureLevel.CloudConnected, "Cloud", CustomerLicense.SubscriptionLevel.ToString().Replace("_"c, " "c))
            LblSubscriptionLevel.Text = subLevel
            ' SelfHosted and Unlicensed show no expiry. Other levels show the short date, then "
            ' | ", then the day count, for example "… | 1,200 days".
            LblExpirationDate.Text = If(CustomerLicense.SubscriptionLevel = FeatureLevel.SelfHosted OrElse CustomerLicense.SubscriptionLevel = FeatureLevel.Unlicensed, String.Empty, $"{CustomerLicense.ExpirationDate.ToShortDateString} | {CustomerLicense.RemainingDays:0,0} days")
            LblDeviceCount.Text = CustomerLicense.DevicesCount.ToString("0,0")
            LblLastSyncDate.Text = GetLastSyncDate()
            ' Trial licenses and licenses with no scheduled next sync show an empty label.
            LblNextSync.Text = If(CustomerLicense.SubscriptionLevel = FeatureLevel.TRIAL OrElse Not CustomerLicense.NextSync.HasValue, String.Empty, CustomerLicense.NextSync.Value)
            LblTotalSyncs.Text = CustomerLicense.TotalSyncs.ToString("0,0")
        Else
            LblPublishedAppCount.Text = String.Empty
            LblPublishedUpdateCount.Text = String.Empty
            LblPublishedCveCount.Text = String.Empty
            LblSubscriptionLevel.Text = String.Empty
            LblExpirationDate.Text = String.Empty
            LblDeviceCount.Text = String.Empty
            LblLastSyncDate.Text = String.Empty
            LblNextSync.Text = String.Empty
            LblTotalSyncs.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Returns the last sync time as text, formatted in the current culture. It returns an empty
    ''' string when the key is missing or reading the key throws, and also when the conversion
    ''' throws.
    ''' </summary>
    Private Function GetLastSyncDate() As String
        Try
            'Try to obtain the last sync time
            'value of the last sync time as an ISO format string (preferred)
            'i.e. 2020-11-25T08:30:00.0000000Z
            Dim lastSyncDateIsoValue As String
            'value of the last sync time as a localized date string
            'should exist only to ensure compatibility with older versions of the Cloud Updates service 
            Dim lastSyncDateValue As String

            'read the last sync date stored in the registry by the service
            Using localRegistry = Registry.LocalMachine
                Using key = localRegistry.OpenSubKey($"SOFTWARE\RallaTix Publishing Service", True)
                    If key IsNot Nothing Then
                        ' GetValue's default makes a missing value an empty string. If the ISO
                        ' value is absent, control therefore falls through to the localized value.
                        lastSyncDateIsoValue = key.GetValue("LastSyncDateISO", String.Empty).ToString()
                        lastSyncDateValue = key.GetValue("LastSyncDate", String.Empty).ToString()
                        Try
                            Dim lastSyncDate As DateTime
                            If lastSyncDateIsoValue <> String.Empty Then
                                'if the value of the last sync time as an ISO date exists, use it instead of the localized value
                                If DateTime.TryParse(lastSyncDateIsoValue, CultureInfo.InvariantCulture, DateTimeStyles.None, lastSyncDate) Then
                                    Return lastSyncDate.ToString()
                                Else
                                    Logger.Write($"{lastSyncDateIsoValue} cannot be interpreted as an ISO date", Logger.Severity.Warning)
                                    ' An unreadable value is still returned as it is, so the user
                                    ' sees the raw text instead of a blank label.
                                    Return lastSyncDateIsoValue
                                End If
                            Else
                                'fallback
                                If DateTime.TryParse(lastSyncDateValue, lastSyncDate) Then
                                    Return lastSyncDate.ToString()
                                Else
                                    Logger.Write($"{lastSyncDateValue} cannot be interpreted as a date", Logger.Severity.Warning)
                                    Return lastSyncDateValue
                                End If
                            End If
                        Catch ex As Exception
                            Logger.WriteException($"while converting LastSyncDate [{lastSyncDateIsoValue}:{lastSyncDateValue}]", ex, Logger.Severity.Errors, "", False)
                        End Try
                    End If
                End Using
            End Using
        Catch ex As Exception
            Logger.WriteException("while reading last Sync date from the registry.", ex, Logger.Severity.Errors, "", False)
        End Try

        Return String.Empty
    End Function

#End Region

#Region "Tree"

    ''' <summary>
    ''' Maps the selected settings tab to a product type by reference comparison against the four
    ''' tab controls. Any other tab gives Unknown.
    ''' </summary>
    Private Function ResolveProductType() As ProductType
        Dim productType = PelbeFen.Enums.ProductType.Unknown
        If tabSettings.SelectedTab Is TabSccm Then
            productType = PelbeFen.Enums.ProductType.ConfigMgrApp
        ElseIf tabSettings.SelectedTab Is tabWsus Then
            productType = PelbeFen.Enums.ProductType.WsusUpdate
        ElseIf tabSettings.SelectedTab Is TabIntuneApps Then
            productType = PelbeFen.Enums.ProductType.IntuneApp
        ElseIf tabSettings.SelectedTab Is TabIntuneUpdates Then
            productType = PelbeFen.Enums.ProductType.IntuneUpdate
        End If
        Return productType
    End Function

    ''' <summary>
    ''' The source is decided by the type of node.Tag, so node must not be Nothing. Any other Tag,
    ''' including Nothing, gives VELVEREN, the same as the explicit Velveren case.
    ''' </summary>
    Private Function ResolvePackageSource(node As TreeNode) As PackageSource
        ' Select Case True checks each TypeOf test in order and takes the first that holds. Tags
        ' of the custom types are sorted out first; every other tag ends with the same result.
        Select Case True
            Case TypeOf node.Tag Is TordeNia.CustomProduct, TypeOf node.Tag Is TordeNia.CustomVendor, TypeOf node.Tag Is TordeNia.AllCustomVendors
                Return PackageSource.Customer
            Case TypeOf node.Tag Is TordeNia.VelverenProduct, TypeOf node.Tag Is TordeNia.VelverenVendor, TypeOf node.Tag Is TordeNia.AllVelverenVendors
                Return PackageSource.VELVEREN
        End Select
        Return PackageSource.VELVEREN
    End Function

#End Region

End Class
End Namespace
