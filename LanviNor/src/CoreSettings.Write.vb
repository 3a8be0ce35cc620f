' Serializes the in-memory state of CoreSettings into the XML settings file. SaveTo first collects
' product flags from the file already on disk. It then writes a whole new document to a randomly
' named file in the same folder, and applies the matching flags to each SearchPattern just before
' that pattern writes itself. Sections such as cloud, ScanSccm, package creation and tenant
' publishing appear only when their conditions hold, and passwords, webhook URIs, the site id and
' tenant secrets go through EncryptPassword. Once the new file is in place,
' WriteRegistryDisabledFeatures runs last.
Imports System.Xml
Imports PelbeFen
Imports VellaRix.Logger
Imports TordeNia
Imports TordeNia.ConfigMgr
Imports TordeNia.Intune
Imports System.IO
Imports System.Text

Partial Public Class CoreSettings
    Inherits Model(Of CoreSettings)

#Region "XML functions"


#Region "Write"

    ''' <summary>
    '''     Save the current state of the class variables to file
    ''' </summary>
    ''' <param name="filename">The full path for where to save the file</param>
    ''' <remarks>Saves a temp file first, before it is copied over the old one</remarks>
    ''' <exception cref="IOException"></exception>
    Public Sub SaveTo(ByVal filename As String)
        ' Encoding.UTF8 carries a byte order mark, so the XmlWriter puts it at the start of the
        ' file, and Indent gives one element per line.
        Dim writerSettings As New XmlWriterSettings With {.Encoding = Encoding.UTF8, .Indent = True}
        ' Only used for its path, Exists and FullName. The target file may not exist yet, for
        ' example on the first save.
        Dim oSettingsFile As New FileInfo(filename)

        ' The temp file sits in the target's own directory, so the final File.Move stays on the
        ' same volume. Path.GetRandomFileName gives it a name that will not clash with the real
        ' settings file.
        Dim oTempFile As New FileInfo(Path.Combine(oSettingsFile.DirectoryName, Path.GetRandomFileName()))

        ' Holds the ProductFlags read from the file on disk before it is replaced, so that flags
        ' stored there are carried into the new file through each pattern's UpdateFlags call
        ' further down.
        Dim productFlagsList = New List(Of ProductFlags)
        ' When no settings file exists yet, the list stays empty, every FirstOrDefault lookup
        ' below returns Nothing, and no pattern's flags are touched.
        If oSettingsFile.Exists Then
            productFlagsList?.AddRange(GetAllProductsFlags(oSettingsFile.FullName))
        End If

        ' Write to temp file
        Using oStream As New FileStream(oTempFile.FullName, FileMode.Create, FileAccess.ReadWrite,
                                       FileShare.None)

            ' The writer writes into the FileStream opened with FileShare.None, so no other
            ' process can open the temp file while the document is being built.
            Using oXmlWriter As XmlWriter = XmlWriter.Create(oStream, writerSettings)
                ' Passing True adds standalone="yes" to the XML declaration.
                oXmlWriter.WriteStartDocument(True)
                ' Root element of the document. Every section below is a child of it, and it is
                ' closed near the end, just before WriteEndDocument.
                oXmlWriter.WriteStartElement("RallaTix-Settings")
                ' Records VERSION_NUMBER on the root element as the version of the format that
                ' produced the file.
                oXmlWriter.WriteAttributeString("version", VERSION_NUMBER)

#Region "Cloud Settings"

                ' The whole cloud section, including the customer id and both PK elements, is left
                ' out unless IsCloudConfigured returns True.
                If IsCloudConfigured() Then

                    oXmlWriter.WriteComment("   Cloud Settings   ")

                    ' Each API base URL is handed to the helper along with DEFAULT_CLOUD_URL and a
                    ' case-insensitive invariant comparison. The helper can then tell whether the
                    ' value matches the default, whatever its casing.
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "CatalogApiBaseUrl", Me.CatalogApiBaseUrl,
                                    DEFAULT_CLOUD_URL, StringComparison.InvariantCultureIgnoreCase)
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "GeoApiBaseUrl", Me.GeoApiBaseUrl,
                                    DEFAULT_CLOUD_URL, StringComparison.InvariantCultureIgnoreCase)
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "SettingsApiBaseUrl", Me.SettingsApiBaseUrl,
                                    DEFAULT_CLOUD_URL, StringComparison.InvariantCultureIgnoreCase)
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "StorageApiBaseUrl", Me.StorageApiBaseUrl,
                                    DEFAULT_CLOUD_URL, StringComparison.InvariantCultureIgnoreCase)
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "UsersApiBaseUrl", Me.UsersApiBaseUrl,
                                    DEFAULT_CLOUD_URL, StringComparison.InvariantCultureIgnoreCase)
                    ' ConnectionName uses String.Empty as its default instead of
                    ' DEFAULT_CLOUD_URL, with the same case-insensitive comparison.
                    WriteStringIfNonEmptyOrDefault(oXmlWriter, "ConnectionName", Me.ConnectionName,
                                    String.Empty, StringComparison.InvariantCultureIgnoreCase)

                    ' Unlike the URLs above, these three are written as elements without any
                    ' check, so an empty value still gives an empty element.
                    oXmlWriter.WriteElementString("CustomerId", Me.CustomerId)
                    ' PublicKey1 and PublicKey2 are stored under the element names PK1 and PK2,
                    ' and they are not passed through EncryptPassword.
                    oXmlWriter.WriteElementString("PK1", Me.PublicKey1)
                    oXmlWriter.WriteElementString("PK2", Me.PublicKey2)

                    oXmlWriter.WriteComment("   End of Cloud settings   ")
                End If

#End Region

#Region "Regular settings"

                ' The schedule is written by WriteXmlFormattedSchedule into the same writer. It is
                ' the first child after the optional cloud section.
                WriteXmlFormattedSchedule(oXmlWriter)
                ' Boolean properties are written with ToString, which yields "True" or "False".
                oXmlWriter.WriteElementString("EnableWsusUpdates", Me.EnableWsusUpdates.ToString())

                oXmlWriter.WriteElementString("UseTrialCatalog", Me.UseTrialCatalog.ToString())

                ' LocalSdp is written only when it holds visible characters. A blank or
                ' whitespace-only value leaves the element out.
                If Not String.IsNullOrWhiteSpace(Me.LocalSdp) Then
                    oXmlWriter.WriteElementString("LocalSdp", Me.LocalSdp)
                End If

                ' LicenseKey is stored under the element name CatalogURL and is trimmed first, so
                ' it must not be Nothing when SaveTo runs.
                oXmlWriter.WriteElementString("CatalogURL", Me.LicenseKey.Trim())

                ' This check uses IsNullOrEmpty, not IsNullOrWhiteSpace, so a backup folder made
                ' only of spaces is still written.
                If Not String.IsNullOrEmpty(Me.SettingsBackupFolder) Then
                    oXmlWriter.WriteElementString("SettingsBackupLocation", Me.SettingsBackupFolder)
                End If

                ' The ShowUpdates element also carries the SQL connection options as attributes:
                ' the system-account flag, the login and the password. The element text holds the
                ' ShowUpdates flag itself.
                oXmlWriter.WriteStartElement("ShowUpdates")
                oXmlWriter.WriteAttributeString("usesystemaccount", Me.UseSystemAccount.ToString())
                oXmlWriter.WriteAttributeString("login", SqlLogin)
                ' An empty or Nothing SqlPassword is written as an empty attribute without calling
                ' EncryptPassword. For example, "" stays "", while any other value is stored in
                ' its encrypted form.
                oXmlWriter.WriteAttributeString("password",
                                    If(String.IsNullOrEmpty(Me.SqlPassword), String.Empty,
                                    EncryptPassword(Me.SqlPassword)))
                oXmlWriter.WriteValue(Me.ShowUpdates.ToString())
                oXmlWriter.WriteEndElement()
                oXmlWriter.WriteElementString("RepublishedUpdatesAppendDatetime",
                                              Me.RepublishedUpdatesAppendDatetime.ToString())

                ' Groups the cleanup options as attributes: the VelverenOnly flag (from
                ' DeleteOnlyVELVERENUpdates) and deleteUnneededUpdateFiles. The
                ' EnableAutomaticCleanup flag is the element text.
                oXmlWriter.WriteStartElement("EnableAutomaticCleanup")
                oXmlWriter.WriteAttributeString("VelverenOnly", Me.DeleteOnlyVELVERENUpdates.ToString())
                oXmlWriter.WriteAttributeString("deleteUnneededUpdateFiles",
                                    Me.DeleteUnneededUpdateFiles.ToString())
                oXmlWriter.WriteValue(Me.EnableAutomaticCleanup.ToString())
                oXmlWriter.WriteEndElement()

                oXmlWriter.WriteElementString("ScriptrunnerLogRetentionDays",
                                              Me.ScriptrunnerLogRetentionDays.ToString())

                ' The two timestamp flags are attributes, and the trimmed URL is the element text.
                ' TimestampServerUrl must not be Nothing because Trim is called on it.
                oXmlWriter.WriteStartElement("TimestampServerUrl")
                oXmlWriter.WriteAttributeString("usedefault", Me.UseDefaultTimestampServer.ToString())
                oXmlWriter.WriteAttributeString("EnforceTimestamping", Me.EnforceTimestamping.ToString())
                oXmlWriter.WriteValue(Me.TimestampServerUrl.Trim())
                oXmlWriter.WriteEndElement()
                ' Logging options follow. MinimumSeverity is written through ToString, and
                ' LogMaxSize and LogMaxCount are written as their string forms.
                oXmlWriter.WriteElementString("MinimumSeverity", Me.MinimumSeverity.ToString())
                oXmlWriter.WriteElementString("LogMaxSize", Me.LogMaxSize.ToString())
                oXmlWriter.WriteElementString("LogMaxCount", Me.LogMaxCount.ToString())

                ' The key and initialization vector are written exactly as held, without
                ' EncryptPassword. Each is left out when blank or whitespace-only.
                If Not String.IsNullOrWhiteSpace(Me.EncryptionKey) Then
                    oXmlWriter.WriteElementString("EncryptionKey", Me.EncryptionKey)
                End If

                If Not String.IsNullOrWhiteSpace(Me.InitializationVector) Then
                    oXmlWriter.WriteElementString("InitializationVector", Me.InitializationVector)
                End If

                ' The Proxy element is always written with its method attribute. Only its children
                ' depend on the method.
                oXmlWriter.WriteStartElement("Proxy")
                oXmlWriter.WriteAttributeString("method", Me.ProxyMethod.ToString())

                ' For ProxyMethods.NoProxy only the method attribute is kept, and the server name
                ' and port are dropped.
                If Me.ProxyMethod <> ProxyMethods.NoProxy Then
                    oXmlWriter.WriteStartElement("Server")
                    oXmlWriter.WriteAttributeString("name", Me.ProxyUrl)
                    oXmlWriter.WriteAttributeString("port", Me.ProxyPort.ToString())
                    oXmlWriter.WriteEndElement()

                    ' Proxy credentials are written only for ExpliciteProxyWithAuth. For the other methods
                    ' only the server is stored.
                    If Me.ProxyMethod = ProxyMethods.ExpliciteProxyWithAuth Then
                        oXmlWriter.WriteStartElement("Authentication")
                        oXmlWriter.WriteAttributeString("login", Me.ProxyLogin)
                        ' The proxy password is stored only in the form EncryptPassword returns.
                        ' The login stays plain text.
                        oXmlWriter.WriteAttributeString("password", EncryptPassword(Me.ProxyPassword))
                        oXmlWriter.WriteEndElement()
                    End If
                End If

                ' Closes Proxy. The Server and Authentication children were opened and closed
                ' inside the conditions above, so only Proxy is still open here.
                oXmlWriter.WriteEndElement()

                ' The Smtp section is written whatever the value of the active attribute, so SMTP
                ' settings are kept even while email reports are off.
                oXmlWriter.WriteStartElement("Smtp")
                oXmlWriter.WriteAttributeString("active", Me.SendEmailReport.ToString())
                oXmlWriter.WriteElementString("Sender", Me.SmtpSender)
                oXmlWriter.WriteElementString("Recipients", Me.SmtpRecipients)
                oXmlWriter.WriteElementString("CCRecipients", Me.SmtpCCRecipients)

                ' The server element carries the auth method, login, port and TLS flag as
                ' attributes, and the host name as its text.
                oXmlWriter.WriteStartElement("Server")
                oXmlWriter.WriteAttributeString("authMethod", Me.SmtpAuthMethod.ToString)
                oXmlWriter.WriteAttributeString("login", Me.SmtpLogin)
                ' Unlike the SQL password above, the SMTP password goes through EncryptPassword
                ' even when it is empty.
                oXmlWriter.WriteAttributeString("password", EncryptPassword(Me.SmtpPassword))
                oXmlWriter.WriteAttributeString("port", Me.SmtpPort.ToString())
                oXmlWriter.WriteAttributeString("tls", Me.SmtpUseTLS.ToString())
                oXmlWriter.WriteValue(Me.SmtpServer)
                oXmlWriter.WriteEndElement()

                ' NoEmailForManualSync, the extra body text and the subject are still inside Smtp,
                ' because Smtp is only closed on the next line after them.
                oXmlWriter.WriteElementString("NoEmailForManualSync", NoEmailForManualSync.ToString())
                oXmlWriter.WriteElementString("AdditionalEmailBodyText", Me.AdditionalEmailBodyText)
                oXmlWriter.WriteElementString("EmailSubject", Me.EmailSubject)
                oXmlWriter.WriteEndElement()

                ' The logo path uses an IsNullOrEmpty check, while OrganizationName below uses
                ' IsNullOrWhiteSpace and is trimmed before it is written.
                If Not String.IsNullOrEmpty(Me.CompanyLogoImagePath) Then
                    oXmlWriter.WriteElementString("CompanyLogoImagePath", Me.CompanyLogoImagePath)
                End If

                If Not String.IsNullOrWhiteSpace(Me.OrganizationName) Then
                    oXmlWriter.WriteElementString("OrganizationName", Me.OrganizationName.Trim())
                End If

                ' Notifications is always written with its enable attribute. With no webhooks it
                ' stays an empty element that holds only that attribute.
                oXmlWriter.WriteStartElement("Notifications")
                oXmlWriter.WriteAttributeString("enable", Me.WebhookNotifications.ToString())
                ' Each NotificationWebhook becomes one WebHook element. Its label, level, target
                ' and inclusion flags are attributes, and the URI and product filters are
                ' children.
                For Each item As NotificationWebhook In Me.NotificationWebhooks
                    oXmlWriter.WriteStartElement("WebHook")
                    oXmlWriter.WriteAttributeString("label", item.Label)
                    oXmlWriter.WriteAttributeString("notifyLevel", item.MessageCategory.ToString())
                    oXmlWriter.WriteAttributeString("target", item.MessagingSystem.ToString())
                    oXmlWriter.WriteAttributeString("IncludeAlertNotifications",
                                        item.IncludeAlertNotifications.ToString())
                    oXmlWriter.WriteAttributeString("IncludeUpdateNotifications",
                                        item.IncludeUpdateNotifications.ToString())
                    oXmlWriter.WriteAttributeString("IncludeConfigMgrNotifications",
                                        item.IncludeConfigMgrNotifications.ToString())
                    oXmlWriter.WriteAttributeString("IncludeIntuneAppNotifications",
                                        item.IncludeIntuneAppNotifications.ToString())
                    oXmlWriter.WriteAttributeString("IncludeIntuneUpdateNotifications",
                                        item.IncludeIntuneUpdateNotifications.ToString())
                    oXmlWriter.WriteAttributeString("PerProductNotifications",
                                        item.PerProductNotifications.ToString())
                    ' The webhook address is stored only in the form EncryptPassword returns,
                    ' under the element URI.
                    oXmlWriter.WriteElementString("URI", EncryptPassword(item.WebHook))

                    ' Only each tenant's Id is stored, as Guid text, in the order the Tenants
                    ' collection gives. Other tenant data for a webhook is not kept here.
                    If item.Tenants.Any() Then
                        oXmlWriter.WriteStartElement("Tenants")
                        For Each itemId As Guid In item.Tenants.Select(Function(t) t.Id).ToList()
                            oXmlWriter.WriteElementString("Tenant", itemId.ToString())
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    ' WSUS Products
                    If item.WsusProducts.Any() Then
                        oXmlWriter.WriteStartElement("WsusProducts")
                        For Each product As String In item.WsusProducts
                            oXmlWriter.WriteElementString("Product", product)
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    ' ConfigMgr Products
                    If item.ConfigMgrProducts.Any() Then
                        oXmlWriter.WriteStartElement("ConfigMgrProducts")
                        For Each product As String In item.ConfigMgrProducts
                            oXmlWriter.WriteElementString("Product", product)
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    ' Intune App Products
                    If item.IntuneAppProducts.Any() Then
                        oXmlWriter.WriteStartElement("IntuneAppProducts")
                        For Each product As String In item.IntuneAppProducts
                            oXmlWriter.WriteElementString("Product", product)
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    ' Intune Update Products
                    If item.IntuneUpdateProducts.Any() Then
                        oXmlWriter.WriteStartElement("IntuneUpdateProducts")
                        For Each product As String In item.IntuneUpdateProducts
                            oXmlWriter.WriteElementString("Product", product)
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    ' Closes the WebHook element opened at the top of this loop, after all its
                    ' optional child lists.
                    oXmlWriter.WriteEndElement()
                Next
                oXmlWriter.WriteEndElement()

                ' Element names do not always match the properties: LaunchConfigManagerSupSync
                ' goes to ConfigMgrSUPSync, and UseLocalContentRepositoryAsPrimarySource goes to
                ' UseLocalContentRepositoryFirst.
                oXmlWriter.WriteElementString("ConfigMgrSUPSync", LaunchConfigManagerSupSync.ToString())
                oXmlWriter.WriteElementString("LocalContentRepository", LocalContentRepository)
                oXmlWriter.WriteElementString("UseLocalContentRepositoryFirst",
                                              UseLocalContentRepositoryAsPrimarySource.ToString())

                oXmlWriter.WriteElementString("DeleteLocalContentFile", DeleteLocalContentFile.ToString())
                oXmlWriter.WriteElementString("DisableSelfUpdate", DisableSelfUpdate.ToString())
                oXmlWriter.WriteElementString("AllowPreviewBuilds", AllowPreviewBuilds.ToString())

                ' TemporaryFolderLocation is left out when empty, so the file holds it only when a
                ' location has been set.
                If Not String.IsNullOrEmpty(Me.TemporaryFolderLocation) Then
                    oXmlWriter.WriteElementString("TemporaryFolderLocation", Me.TemporaryFolderLocation)
                End If

                ' DisableSccmFeature and DisableWsusFeature are stored as DisableSccmPublishing
                ' and DisableWsusPublishing, with each value written as "True" or "False".
                oXmlWriter.WriteElementString("DisableSccmPublishing", Me.DisableSccmFeature.ToString())
                oXmlWriter.WriteElementString("DisableWsusPublishing", Me.DisableWsusFeature.ToString())
                oXmlWriter.WriteElementString("CveFilePath", Me.CveFilePath)

                ' The ScanSccm element is written only when both the server name and the database
                ' name are non-empty. If either is missing, all scan and auto-enroll options are
                ' left out of the file.
                If Not String.IsNullOrEmpty(ScanSccmServerName) AndAlso Not String.IsNullOrEmpty(ScanSccmDatabaseName) _
                Then
                    oXmlWriter.WriteStartElement("ScanSccm")
                    oXmlWriter.WriteAttributeString("Database", Me.ScanSccmDatabaseName)
                    oXmlWriter.WriteAttributeString("AuthMethod", Me.ScanSccmConnectionMethod.ToString())
                    ' DeviceCollection is an optional attribute and is left out when empty.
                    If Not String.IsNullOrEmpty(DeviceCollection) Then
                        oXmlWriter.WriteAttributeString("DeviceCollection", Me.DeviceCollection)
                    End If

                    oXmlWriter.WriteAttributeString("AutoEnrollUpdates", Me.AutoEnrollUpdatesBasedOnSCCM.ToString())
                    ' Each auto-enroll flag is stored next to its threshold as a pair of
                    ' attributes, first for updates, then for applications.
                    oXmlWriter.WriteAttributeString("UpdateThreshold", Me.AutoEnrollUpdatesThreshold.ToString())
                    oXmlWriter.WriteAttributeString("AutoEnrollUnderThresholdAsMetadataOnly",
                                                    Me.AutoEnrollUnderThresholdAsMetadataOnly.ToString())

                    oXmlWriter.WriteAttributeString("AutoEnrollApplications",
                                                    Me.AutoEnrollApplicationsBasedOnSCCM.ToString())
                    oXmlWriter.WriteAttributeString("ApplicationThreshold",
                                                    Me.AutoEnrollApplicationsThreshold.ToString())

                    ' Credentials are stored only for the SqlUser method. The password is
                    ' encrypted and the username is stored as plain text. Other methods store no
                    ' login at all.
                    If (ScanSccmConnectionMethod = ScanSccmAuthMethod.SqlUser) Then
                        oXmlWriter.WriteAttributeString("Password", EncryptPassword(ScanSccmPassword))
                        oXmlWriter.WriteAttributeString("Username", Me.ScanSccmUsername)
                    End If

                    ' The scan server name is the element text, written after all the attributes
                    ' because attributes must come before content.
                    oXmlWriter.WriteValue(Me.ScanSccmServerName)
                    oXmlWriter.WriteEndElement()
                End If

#End Region

#Region "ConfigMgr applications"

                ' The package section is written when applications are enabled, or when a provider
                ' name is set even with applications disabled. For example, EnableSccmApplications
                ' False with SmsProviderName set still writes the block, and AllowPackageCreation
                ' then holds "False".
                If Me.EnableSccmApplications OrElse Not String.IsNullOrEmpty(SmsProviderName) Then
                    oXmlWriter.WriteComment("  Base Install  ")
                    oXmlWriter.WriteStartElement("AllowPackageCreation")
                    ' The provider name is trimmed before it is stored as the SccmServer
                    ' attribute.
                    oXmlWriter.WriteAttributeString("SccmServer", Me.SmsProviderName.Trim())

                    If Not String.IsNullOrWhiteSpace(SmsSiteId) Then
                        ' The site id is trimmed and then encrypted. The billing collection id
                        ' below is only trimmed.
                        oXmlWriter.WriteAttributeString("SiteId", EncryptPassword(SmsSiteId.Trim()))
                    End If

                    If Not String.IsNullOrWhiteSpace(SmsBillingCollectionId) Then
                        oXmlWriter.WriteAttributeString("SmsBillingCollectionId", SmsBillingCollectionId.Trim())
                    End If

                    oXmlWriter.WriteAttributeString("DistributeToAllDPs",
                                                    Me.DistributeToAllDPs.ToString())

                    oXmlWriter.WriteAttributeString("DelayAppUpgrade", Me.DelayAppUpgrade.ToString())
                    oXmlWriter.WriteAttributeString("EnableAppRetention", Me.EnableAppRetention.ToString())
                    ' AppRetentionRange is always written, but DeleteDeployments is added only
                    ' while retention is enabled.
                    oXmlWriter.WriteAttributeString("AppRetentionRange", Me.AppRetentionRange.ToString())
                    If Me.EnableAppRetention Then
                        oXmlWriter.WriteAttributeString("DeleteDeployments",
                                                        Me.AppRetentionDeleteDeployments.ToString())
                    End If

                    ' The element text of AllowPackageCreation is the EnableSccmApplications flag,
                    ' written after all its attributes.
                    oXmlWriter.WriteValue(Me.EnableSccmApplications.ToString())
                    oXmlWriter.WriteEndElement()

                    ' Moving content
                    If Me.MoveApplications Then
                        oXmlWriter.WriteStartElement("MoveApplications")
                        oXmlWriter.WriteAttributeString("ConsoleFolderPath", Me.ConsoleFolderPath)
                        oXmlWriter.WriteEndElement()
                    End If

                    Dim cmsPackageUpdateOptions As PackageUpdateOptions

                    oXmlWriter.WriteElementString("SignDetectionScripts", Me.SignDetectionScripts.ToString())
                    ' PackageSourceFolder is trimmed, so it must not be Nothing whenever this
                    ' section is written.
                    oXmlWriter.WriteElementString("PackageSourceFolder", Me.PackageSourceFolder.Trim())
                    oXmlWriter.WriteElementString("AllowAppTaskSequence", Me.AllowAppTaskSequence.ToString())
                    oXmlWriter.WriteElementString("AllowDPFromSiteDefaultBoundary",
                                                  Me.AllowDPFromSiteDefaultBoundary.ToString())
                    oXmlWriter.WriteElementString("RemoveAdminCategoriesFromRetainedApps",
                                                    Me.RemoveAdminCategoriesFromRetainedApps.ToString())
                    oXmlWriter.WriteElementString("RemoveAppVersion", Me.RemoveAppVersion.ToString())
                    ' SmsCredential stores the login as plain text and the password in encrypted
                    ' form. The impersonation flag is the element text.
                    oXmlWriter.WriteStartElement("SmsCredential")
                    oXmlWriter.WriteAttributeString("Login", SmsLogin)
                    oXmlWriter.WriteAttributeString("Password", EncryptPassword(SmsPassword))
                    oXmlWriter.WriteValue(Me.SmsImpersonation.ToString())
                    oXmlWriter.WriteEndElement()

                    ' The current PackageUpdateOption is copied into the local variable and
                    ' written as the name ToString returns.
                    cmsPackageUpdateOptions = PackageUpdateOption
                    oXmlWriter.WriteElementString("PackageUpdateOption", cmsPackageUpdateOptions.ToString())

                    ' Added Option for other DP Groups
                    ' Define the Locations to Update
                    If (DpGroupList.Count > 0) Then
                        oXmlWriter.WriteStartElement("DistributionPointGroups")
                        For Each dpGroup As SmsDistributionPointGroup In DpGroupList
                            oXmlWriter.WriteStartElement("DistributionPointGroup")
                            oXmlWriter.WriteAttributeString("GroupName", dpGroup.Name)
                            If Not String.IsNullOrWhiteSpace(dpGroup.GroupId) Then
                                oXmlWriter.WriteAttributeString("GroupId", dpGroup.GroupId)
                            End If
                            oXmlWriter.WriteEndElement()
                        Next
                        oXmlWriter.WriteEndElement()
                    End If

                    oXmlWriter.WriteComment("  Installable Applications  ")
                    oXmlWriter.WriteStartElement("Packages")
                    ' Each pattern looks up the first ProductFlags whose ObjectId equals its
                    ' ProductId. When one is found, UpdateFlags applies it before the pattern
                    ' writes itself. The same lookup is repeated for every pattern list further
                    ' down.
                    For Each installableApplication As SearchPattern In Me.InstallableApplications
                        Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                            Function(p) installableApplication.ProductId = p?.ObjectId)

                        If productFlag IsNot Nothing Then
                            installableApplication.UpdateFlags(productFlag)
                        End If
                        ' Standard and custom installables share ProductType.ConfigMgrApp. Only
                        ' the parent element, Packages or CustomPackages, tells them apart.
                        installableApplication.WriteXmlFormattedPattern(oXmlWriter, ProductType.ConfigMgrApp)
                    Next

                    ' The warning counts both the standard and the custom lists, and is skipped
                    ' when the feature is disabled. For example, 0 and 0 with DisableSccmFeature
                    ' False logs it, but the save still goes on.
                    If Me.InstallableApplications.Count = 0 AndAlso Me.CustomInstallableApplications.Count = 0 AndAlso
                   Not Me.DisableSccmFeature Then
                        Write(My.Resources.Warning_NoInstallableApplicationsInSettings, Severity.Warning)
                    End If
                    ' Closes Packages. The check above runs before this close and inside the
                    ' package section, so it only fires when that section is written.
                    oXmlWriter.WriteEndElement()

                    oXmlWriter.WriteComment("  Custom Installable Applications  ")
                    oXmlWriter.WriteStartElement("CustomPackages")
                    For Each installableApplication As SearchPattern In Me.CustomInstallableApplications

                        Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                            Function(p) installableApplication.ProductId = p?.ObjectId)

                        If productFlag IsNot Nothing Then
                            installableApplication.UpdateFlags(productFlag)
                        End If
                        installableApplication.WriteXmlFormattedPattern(oXmlWriter, ProductType.ConfigMgrApp)
                    Next
                    oXmlWriter.WriteEndElement()

#End Region

                End If

#Region "WSUS vendors"

                ' SearchPatterns and CustomSearchPatterns are always written, even when empty.
                ' Their patterns are written as ProductType.WsusUpdate.
                oXmlWriter.WriteComment("  Updatable Applications  ")
                oXmlWriter.WriteStartElement("SearchPatterns")
                For Each updatableApplication As SearchPattern In Me.UpdatableApplications

                    Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                        Function(p) updatableApplication.ProductId = p?.ObjectId)

                    If productFlag IsNot Nothing Then
                        updatableApplication.UpdateFlags(productFlag)
                    End If
                    updatableApplication.WriteXmlFormattedPattern(oXmlWriter, ProductType.WsusUpdate)
                Next
                oXmlWriter.WriteEndElement()

                oXmlWriter.WriteComment("  Custom Updatable Applications  ")
                oXmlWriter.WriteStartElement("CustomSearchPatterns")
                For Each updatableApplication As SearchPattern In Me.CustomUpdatableApplications

                    Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                        Function(p) updatableApplication.ProductId = p?.ObjectId)

                    If productFlag IsNot Nothing Then
                        updatableApplication.UpdateFlags(productFlag)
                    End If
                    updatableApplication.WriteXmlFormattedPattern(oXmlWriter, ProductType.WsusUpdate)
                Next
                oXmlWriter.WriteEndElement()

#End Region

#Region "Intune Publishing"

                ' The Intune block appears only if at least one tenant passes
                ' ShouldProcess(). Once it does, every tenant in IntuneTenants is
                ' written, including those that would not pass.
                If Me.IntuneTenants.Any(Function(t) t.ShouldProcess()) Then
                    oXmlWriter.WriteComment("   Intune Publishing   ")
                    ' The tenant block starts with two shared attributes, RetainCryptoInfo and
                    ' GraphItemsPerPage, before the per-tenant elements.
                    oXmlWriter.WriteStartElement("IntuneTenants")
                    oXmlWriter.WriteAttributeString("RetainCryptoInfo",
                                                    Me.RetainIntuneEncryptionInfo.ToString())

                    oXmlWriter.WriteAttributeString("GraphItemsPerPage", Me.GraphItemsPerPage.ToString())
                    For Each tenant As Tenant In Me.IntuneTenants
                        oXmlWriter.WriteStartElement("Tenant")
                        oXmlWriter.WriteAttributeString("Id", tenant.Id.ToString())
                        ' The FriendlyName comes from the tenant's AuthenticationSettings, not
                        ' from the tenant object itself.
                        oXmlWriter.WriteAttributeString("FriendlyName", tenant.AuthenticationSettings.FriendlyName)
                        oXmlWriter.WriteAttributeString("EnableApplications",
                                                        tenant.EnableApplicationsPublishing.ToString())
                        oXmlWriter.WriteAttributeString("EnableUpdates",
                                                        tenant.EnableUpdatesPublishing.ToString())

                        oXmlWriter.WriteAttributeString("AutoEnrollUpdatesBasedOnIntune",
                                            tenant.AutoEnrollUpdatesBasedOnScan.ToString())
                        oXmlWriter.WriteAttributeString("UpdateThresholdBasedOnIntune",
                                                      tenant.UpdateThresholdBasedOnScan.ToString())

                        oXmlWriter.WriteAttributeString("AutoEnrollApplicationsBasedOnIntune",
                                            tenant.AutoEnrollApplicationsBasedOnScan.ToString())
                        oXmlWriter.WriteAttributeString("ApplicationThresholdBasedOnIntune",
                                                      tenant.ApplicationThresholdBasedOnScan.ToString())

                        oXmlWriter.WriteElementString("ApplicationId",
                                                      tenant.AuthenticationSettings.ApplicationId.ToString())
                        ' The application secret is stored in encrypted form, while the
                        ' application id, the thumbprints and the URLs below are stored as plain
                        ' text.
                        oXmlWriter.WriteElementString("ApplicationSecret",
                                                     EncryptPassword(tenant.AuthenticationSettings.ApplicationSecret))

                        ' The certificate thumbprint is the element text. The store name and the
                        ' certificate-auth switch are attributes.
                        oXmlWriter.WriteStartElement("ApplicationCertificateThumbprint")
                        oXmlWriter.WriteAttributeString("StoreName",
                                                        tenant.AuthenticationSettings.ApplicationCertificateStoreName)
                        oXmlWriter.WriteAttributeString("Enabled",
                                                        tenant.AuthenticationSettings.UseCertificateAuth)
                        oXmlWriter.WriteValue(tenant.AuthenticationSettings.ApplicationCertificateThumbprint)
                        oXmlWriter.WriteEndElement()

                        oXmlWriter.WriteElementString("Authority", tenant.AuthenticationSettings.Authority)
                        oXmlWriter.WriteElementString("BaseUrl", tenant.AuthenticationSettings.GraphBaseUrl)
                        oXmlWriter.WriteElementString("AuthenticationUrl",
                                                      tenant.AuthenticationSettings.AuthenticationUrl)


                        ' The tenant logo path is written only when it holds visible characters.
                        If Not String.IsNullOrWhiteSpace(tenant.CompanyLogoPath) Then
                            oXmlWriter.WriteElementString("CompanyLogoPath", tenant.CompanyLogoPath)
                        End If

                        oXmlWriter.WriteElementString("SignDetectionScripts",
                            (tenant.PublishingSettings.SignDetectionScripts).ToString())
                        oXmlWriter.WriteStartElement("CodeSigningCertificateThumbprint")
                        oXmlWriter.WriteAttributeString("StoreName",
                                tenant.PublishingSettings.CodeSigningCertificateStoreName)
                        oXmlWriter.WriteValue(tenant.PublishingSettings.CodeSigningCertificateThumbprint)
                        oXmlWriter.WriteEndElement()

                        oXmlWriter.WriteElementString("AllowAvailableUninstall",
                                                   tenant.PublishingSettings.AllowAvailableUninstall.ToString())
                        oXmlWriter.WriteElementString("CopyAssignments",
                                                        tenant.PublishingSettings.CopyAssignments.ToString())
                        oXmlWriter.WriteElementString("CopyRequirements",
                                                        tenant.PublishingSettings.CopyRequirements.ToString())
                        oXmlWriter.WriteElementString("DeleteAssignments",
                                                        tenant.PublishingSettings.DeleteAssignments.ToString())
                        oXmlWriter.WriteElementString("UpdateAppDependencies",
                                                     tenant.PublishingSettings.UpdateAppDependencies.ToString())
                        oXmlWriter.WriteElementString("DeleteApp",
                                                      tenant.PublishingSettings.DeleteApplications.ToString())
                        oXmlWriter.WriteElementString("RetainApp",
                                                     tenant.PublishingSettings.ApplicationRetentionRange.ToString())
                        oXmlWriter.WriteElementString("DeleteUpdates",
                                                     tenant.PublishingSettings.DeleteUpdates.ToString())
                        oXmlWriter.WriteElementString("RetainUpdates",
                                                     tenant.PublishingSettings.UpdateRetentionRange.ToString())
                        ' Win32MaxRuntime is written only when MaxRunTime has a value other than
                        ' 120. For example, Nothing or 120 is not stored, while 90 is written as
                        ' "90".
                        If (tenant.PublishingSettings.MaxRunTime.HasValue AndAlso
                            tenant.PublishingSettings.MaxRunTime <> 120) Then
                            oXmlWriter.WriteElementString("Win32MaxRuntime",
                                                     tenant.PublishingSettings.MaxRunTime.ToString())
                        End If

                        ' This check is only for Nothing, so an empty tenant organization name is
                        ' still written as an empty element, unlike the top-level
                        ' OrganizationName.
                        If tenant.OrganizationName IsNot Nothing Then
                            oXmlWriter.WriteElementString("OrganizationName", tenant.OrganizationName)
                        End If

                        ' Both override flags are stored only by their presence as empty elements.
                        ' A False value writes nothing.
                        If (tenant.OverrideCompanyLogoPath = True) Then
                            oXmlWriter.WriteElementString("OverrideCompanyLogoPath", String.Empty)
                        End If

                        If (tenant.OverrideEnduserNotificationLocalization = True) Then
                            oXmlWriter.WriteElementString("OverrideEnduserNotificationLocalization", String.Empty)
                        End If

                        oXmlWriter.WriteElementString("UpdateEspAssociation",
                                                        tenant.PublishingSettings.UpdateEspAssociation.ToString())
                        If tenant.EnabledApplications.Any Then
                            ' Tenant applications are grouped under the element name held in
                            ' CONFIGMGR_APP_FOLDER_NAME, but they are written with
                            ' ProductType.IntuneApp.
                            oXmlWriter.WriteStartElement(CONFIGMGR_APP_FOLDER_NAME)
                            For Each installableApplication As SearchPattern In tenant.EnabledApplications

                                Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                                    Function(p) installableApplication.ProductId = p?.ObjectId)

                                If productFlag IsNot Nothing Then
                                    installableApplication.UpdateFlags(productFlag)
                                End If
                                installableApplication.WriteXmlFormattedPattern(oXmlWriter,
                                                                              ProductType.IntuneApp)
                            Next
                            oXmlWriter.WriteEndElement()
                        End If
                        If tenant.EnabledCustomApplications.Any Then
                            oXmlWriter.WriteStartElement("CustomApplications")
                            For Each installableApplication As SearchPattern In tenant.EnabledCustomApplications

                                Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                                    Function(p) installableApplication.ProductId = p?.ObjectId)

                                If productFlag IsNot Nothing Then
                                    installableApplication.UpdateFlags(productFlag)
                                End If
                                installableApplication.WriteXmlFormattedPattern(oXmlWriter,
                                                                              ProductType.IntuneApp)
                            Next
                            oXmlWriter.WriteEndElement()
                        End If

                        ' Tenant updates and custom updates below are written with
                        ' ProductType.IntuneUpdate, each list under its own parent element and
                        ' only when it has entries.
                        If tenant.EnabledUpdates.Any Then
                            oXmlWriter.WriteStartElement("Updates")
                            For Each installableApplication As SearchPattern In tenant.EnabledUpdates

                                Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                                    Function(p) installableApplication.ProductId = p?.ObjectId)

                                If productFlag IsNot Nothing Then
                                    installableApplication.UpdateFlags(productFlag)
                                End If
                                installableApplication.WriteXmlFormattedPattern(oXmlWriter,
                                                                              ProductType.IntuneUpdate)
                            Next
                            oXmlWriter.WriteEndElement()
                        End If

                        ' Store Custom Updates for deployment in Intune
                        If tenant.EnabledCustomUpdates.Any Then
                            oXmlWriter.WriteStartElement("CustomUpdates")
                            For Each installableApplication As SearchPattern In tenant.EnabledCustomUpdates

                                Dim productFlag As ProductFlags = productFlagsList?.FirstOrDefault(
                                    Function(p) installableApplication.ProductId = p?.ObjectId)

                                If productFlag IsNot Nothing Then
                                    installableApplication.UpdateFlags(productFlag)
                                End If
                                installableApplication.WriteXmlFormattedPattern(oXmlWriter,
                                                                              ProductType.IntuneUpdate)
                            Next
                            oXmlWriter.WriteEndElement()
                        End If

                        ' Save Auto Deployment Rules for each Tenant
                        If tenant.AutomaticDeploymentRules.Any() = True Then
                            oXmlWriter.WriteComment("   Intune Automatic Deployment Rules  ")
                            oXmlWriter.WriteStartElement("AutomaticDeploymentRules")

                            ' Each rule keeps its Id, Name and Description as attributes. Its
                            ' filters go inside a Rules element, and its optional assignments
                            ' follow.
                            For Each deploymentRule As IntuneDynamicAssignmentRule In tenant.AutomaticDeploymentRules
                                oXmlWriter.WriteStartElement("DeploymentRule")
                                oXmlWriter.WriteAttributeString("Id", deploymentRule.Id.ToString())
                                oXmlWriter.WriteAttributeString("Name", deploymentRule.Name)
                                oXmlWriter.WriteAttributeString("Description", deploymentRule.Description)
                                oXmlWriter.WriteStartElement("Rules")

                                ' Only enabled filters are written, as their FilterType with the
                                ' text from GetFilterValues. If every filter is disabled, Rules is
                                ' left empty.
                                For Each rule As IntuneDynamicAssignmentFilter In deploymentRule.Rules
                                    If rule.Enabled = True Then
                                        oXmlWriter.WriteStartElement("Rule")
                                        oXmlWriter.WriteAttributeString("Type",
                                                                        rule.FilterType.ToString())
                                        oXmlWriter.WriteValue(rule.GetFilterValues())
                                        oXmlWriter.WriteEndElement()
                                    End If
                                Next
                                oXmlWriter.WriteEndElement()

                                ' Assignments are delegated to
                                ' SearchPattern.WriteIntuneAssignments only when the object exists
                                ' and has at least one item.
                                If deploymentRule.Assignments IsNot Nothing AndAlso
                                   deploymentRule.Assignments.Items.Any() Then
                                    SearchPattern.WriteIntuneAssignments(oXmlWriter,
                                    deploymentRule.Assignments)
                                End If
                                oXmlWriter.WriteEndElement()

                            Next
                            oXmlWriter.WriteEndElement()
                        End If

                        ' Save the Defaults for each tenant
                        oXmlWriter.WriteStartElement("DefaultOptions")
                        If tenant.DefaultRightClickOptionsForIntuneApps.Any() = True Then
                            WriteDefaultOptions(oXmlWriter, tenant.DefaultRightClickOptionsForIntuneApps,
                                                "Intune Applications")
                        End If
                        If tenant.DefaultRightClickOptionsForCustomIntuneApps.Any() = True Then
                            WriteDefaultOptions(oXmlWriter, tenant.DefaultRightClickOptionsForCustomIntuneApps,
                                                "Custom Intune Applications")
                        End If
                        If tenant.DefaultRightClickOptionsForIntuneUpdates.Any() = True Then
                            WriteDefaultOptions(oXmlWriter, tenant.DefaultRightClickOptionsForIntuneUpdates,
                                                "Intune Updates")
                        End If
                        If tenant.DefaultRightClickOptionsForCustomIntuneUpdates.Any() = True Then
                            WriteDefaultOptions(oXmlWriter, tenant.DefaultRightClickOptionsForCustomIntuneUpdates,
                                                "Custom Intune Updates")
                        End If
                        oXmlWriter.WriteEndElement()

                        ' Closes this tenant's Tenant element. IntuneTenants itself is closed
                        ' after the loop.
                        oXmlWriter.WriteEndElement()
                    Next
                    oXmlWriter.WriteEndElement()
                End If

                ' This loop runs over every tenant whether or not the tenant block was written. It
                ' only logs warnings and writes nothing to the file.
                For Each tenantSetting In Me.IntuneTenants
                    ' A tenant with application publishing switched on but no standard or custom
                    ' applications gets a warning with its FriendlyName in brackets. Updates are
                    ' checked the same way below.
                    If Not tenantSetting.EnabledApplications.Any AndAlso Not tenantSetting.EnabledCustomApplications.Any AndAlso tenantSetting.EnableApplicationsPublishing Then
                        Write($"{My.Resources.Warning_NoIntuneApplicationsInSettings} [Tenant: {tenantSetting.AuthenticationSettings.FriendlyName}]", Severity.Warning)
                    End If
                    If Not tenantSetting.EnabledUpdates.Any AndAlso Not tenantSetting.EnabledCustomUpdates.Any AndAlso tenantSetting.EnableUpdatesPublishing Then
                        Write($"{My.Resources.Warning_NoIntuneUpdatesInSettings} [Tenant: {tenantSetting.AuthenticationSettings.FriendlyName}]", Severity.Warning)
                    End If
                Next

#End Region

#Region "CVEs to import"

                oXmlWriter.WriteComment("   CVEs to Import  ")
                ' The three CVE totals are stored as attributes of CveToImport, ahead of the
                ' entries themselves.
                oXmlWriter.WriteStartElement("CveToImport")
                oXmlWriter.WriteAttributeString("TotalCve", Me.TotalCVECount)
                oXmlWriter.WriteAttributeString("CatalogCve", Me.TotalCatalogCVECount)
                oXmlWriter.WriteAttributeString("WsusCve", Me.TotalWsusCVECount)

                ' One Cve element is written for each value of CveToImport, holding the vendor and
                ' product names and ids plus the package id. The order is the collection's own
                ' enumeration order.
                For Each item As CvePatchInfo In Me.CveToImport.Values
                    oXmlWriter.WriteStartElement("Cve")
                    oXmlWriter.WriteAttributeString("VendorName", item.VendorName)
                    oXmlWriter.WriteAttributeString("VendorId", item.VendorId.ToString())
                    oXmlWriter.WriteAttributeString("ProductName", item.ProductName)
                    oXmlWriter.WriteAttributeString("ProductId", item.ProductId.ToString())
                    oXmlWriter.WriteAttributeString("PackageId", item.PackageId.ToString())
                    oXmlWriter.WriteEndElement()
                Next
                oXmlWriter.WriteEndElement()

                ' UnknownCVEs is always written, with one Cve child per id, and stays empty when
                ' there are none.
                oXmlWriter.WriteStartElement("UnknownCVEs")
                For Each unknownId In Me.UnknownCVEs
                    oXmlWriter.WriteElementString("Cve", unknownId)
                Next
                oXmlWriter.WriteEndElement()

#End Region

                ' Default options for WSUS/SCCM Publishing
                oXmlWriter.WriteComment("   Default Right-click options   ")
                ' This root-level DefaultOptions is separate from the per-tenant ones and uses the
                ' labels WSUS, SCCM and CustomSCCM for its three lists.
                oXmlWriter.WriteStartElement("DefaultOptions")
                If Me.DefaultRightClickOptionsForWsus.Any() = True Then
                    WriteDefaultOptions(oXmlWriter, Me.DefaultRightClickOptionsForWsus, "WSUS")
                End If
                If Me.DefaultRightClickOptionsForSccm.Any() = True Then
                    WriteDefaultOptions(oXmlWriter, Me.DefaultRightClickOptionsForSccm, "SCCM")
                End If
                If Me.DefaultRightClickOptionsForCustomSccm.Any() = True Then
                    WriteDefaultOptions(oXmlWriter, Me.DefaultRightClickOptionsForCustomSccm, "CustomSCCM")
                End If
                oXmlWriter.WriteEndElement()

                ' The caller is named in the warning text. For example, a call from the service
                ' gives "by service ", a user call gives "by the user ", and any other caller
                ' keeps "by another process ".
                If Me.UpdatableApplications.Count = 0 AndAlso Me.EnableWsusUpdates Then
                    Dim sSource As String = "by another process "
                    Select Case GetCallingClassName()

                        Case CallingProcess.Service

                            sSource = "by service "

                        Case CallingProcess.User
                            sSource = "by the user "
                    End Select
                    Write(
                     $"{My.Resources.Warning_NoUpdatableApplicationsInSettings1}{sSource}{My.Resources.Warning_NoUpdatableApplicationsInSettings2}",
                     Severity.Warning)
                End If

                ' Closes the root RallaTix-Settings element opened at the start of the document.
                oXmlWriter.WriteEndElement()

                ' The writer is flushed and closed here, inside both Using blocks, so the whole
                ' document reaches the temp file before its size is checked below.
                oXmlWriter.WriteEndDocument()
                oXmlWriter.Flush()
                oXmlWriter.Close()

            End Using
        End Using

        ' FileInfo caches Exists and Length from when it was created, before the temp file
        ' existed. Without Refresh, the check below would see no file.
        oTempFile.Refresh()
        ' A temp file that is missing or has zero length is treated as a failed write, and the
        ' existing settings file is then left untouched.
        If oTempFile.Exists AndAlso oTempFile.Length > 0 Then
            ' File.Move with two paths throws IOException if the destination exists, so the old
            ' file is deleted first.
            If oSettingsFile.Exists Then
                oSettingsFile.Delete()
            End If

            File.Move(oTempFile.FullName, oSettingsFile.FullName)
        Else
            ' The failure is logged with Severity.Errors and then raised as an IOException that
            ' includes the temp file's path.
            Write("Unable to save the current Settings to a temporary file", Severity.Errors)
            Throw New IOException($"Unable to save the current Settings to a temporary file. {oTempFile.FullName}")
        End If

        ' Runs only after a successful replace. The exception above leaves this method before this
        ' call is reached.
        WriteRegistryDisabledFeatures()
    End Sub


#End Region

#End Region

End Class
