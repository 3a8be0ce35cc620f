using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using TordeNia;
using TordeNia.Intune;
using static PelbeFen.Enums;

namespace AlroRex.Settings
{
    public partial class CoreSettings
    {
        private const string SettingsFormatVersion = "1.0";

        /// <summary>
        /// Writes the settings document that ProcessCoreSettingsXml reads back. The stream is left
        /// open. Flags stored per product in the file being replaced (productFlags) are applied to
        /// the matching search patterns before they are written.
        /// </summary>
        public void SaveToStream(Stream stream, List<ProductFlags> productFlags = null)
        {
            var writerSettings = new XmlWriterSettings { Encoding = new UTF8Encoding(true), Indent = true, CloseOutput = false };

            using (var writer = XmlWriter.Create(stream, writerSettings))
            {
                writer.WriteStartDocument(true);
                writer.WriteStartElement("RallaTix-Settings");
                writer.WriteAttributeString("version", SettingsFormatVersion);
                // The verifier lets an import detect secrets written under other keys.
                if (_cryptoProvider != null)
                {
                    writer.WriteAttributeString(EncryptionVerifierAttributeName, EncryptionVerifierVersionPrefix + _cryptoProvider.Encrypt(EncryptionVerifierPlaintext));
                }

                if (IsCloudConfigured())
                {
                    writer.WriteComment("   Cloud Settings   ");
                    WriteStringIfNonEmptyOrDefault(writer, "CatalogApiBaseUrl", CatalogApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "GeoApiBaseUrl", GeoApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "MigrationApiBaseUrl", MigrationApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "SettingsApiBaseUrl", SettingsApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "StorageApiBaseUrl", StorageApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "StorageUploadApiBaseUrl", StorageUploadApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "UsersApiBaseUrl", UsersApiBaseUrl, CloudBaseUrl);
                    WriteStringIfNonEmptyOrDefault(writer, "ConnectionName", ConnectionName, string.Empty);
                    writer.WriteElementString("CustomerId", CustomerId);
                    writer.WriteElementString("PK1", PublicKey1);
                    writer.WriteElementString("PK2", PublicKey2);
                    writer.WriteComment("   End of Cloud settings   ");
                }
                writer.WriteElementString("MigrationStatus", MigrationEnabled.ToString());
                writer.WriteElementString("CloudConnectionAutoCleared", CloudConnectionAutoCleared.ToString());

                var xmlWriter = writer;
                WriteXmlFormattedSchedule(ref xmlWriter);
                WriteXmlFormattedSyncSchedules(ref xmlWriter);
                WriteXmlFormattedSyncReport(writer);
                writer.WriteElementString("EnableSyncPriority", EnableSyncPriority.ToString());
                writer.WriteElementString("SyncPriorityMinimumSeverity", SyncPriorityMinimumSeverity.ToString());
                writer.WriteElementString("SyncPriorityMinimumCveCount", SyncPriorityMinimumCveCount.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("EnableWsusUpdates", EnableWsusUpdates.ToString());
                writer.WriteElementString("UseTrialCatalog", UseTrialCatalog.ToString());
                if (!string.IsNullOrWhiteSpace(LocalSdp))
                {
                    writer.WriteElementString("LocalSdp", LocalSdp);
                }
                if (!string.IsNullOrWhiteSpace(CustomSupportedProducts))
                {
                    writer.WriteElementString("CustomSupportedProducts", CustomSupportedProducts);
                }
                // The licence key is stored under the element name CatalogURL.
                writer.WriteElementString("CatalogURL", (LicenseKey ?? string.Empty).Trim());
                if (!string.IsNullOrEmpty(SettingsBackupFolder))
                {
                    writer.WriteElementString("SettingsBackupLocation", SettingsBackupFolder);
                }

                // Attributes must go out before the element value.
                writer.WriteStartElement("ShowUpdates");
                writer.WriteAttributeString("usesystemaccount", UseSystemAccount.ToString());
                writer.WriteAttributeString("login", SqlLogin ?? string.Empty);
                writer.WriteAttributeString("password", string.IsNullOrEmpty(SqlPassword) ? string.Empty : EncryptPassword(SqlPassword));
                writer.WriteValue(ShowUpdates.ToString());
                writer.WriteEndElement();
                writer.WriteElementString("RepublishedUpdatesAppendDatetime", RepublishedUpdatesAppendDatetime.ToString());
                writer.WriteElementString("WsusPublishingConcurrency", WsusPublishingConcurrency.ToString(CultureInfo.InvariantCulture));

                writer.WriteStartElement("EnableAutomaticCleanup");
                writer.WriteAttributeString("VelverenOnly", DeleteOnlyVELVERENUpdates.ToString());
                writer.WriteAttributeString("deleteUnneededUpdateFiles", DeleteUnneededUpdateFiles.ToString());
                writer.WriteValue(EnableAutomaticCleanup.ToString());
                writer.WriteEndElement();

                writer.WriteElementString("ScriptrunnerLogRetentionDays", ScriptrunnerLogRetentionDays.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("ScriptrunnerMsiMaxRuntime", ScriptrunnerMsiMaxRuntime.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("IsScriptrunnerMsiMaxRuntimeEnabled", IsScriptrunnerMsiMaxRuntimeEnabled.ToString());

                writer.WriteStartElement("TimestampServerUrl");
                writer.WriteAttributeString("usedefault", UseDefaultTimestampServer.ToString());
                writer.WriteAttributeString("EnforceTimestamping", EnforceTimestamping.ToString());
                writer.WriteValue((TimestampServerUrl ?? string.Empty).Trim());
                writer.WriteEndElement();
                writer.WriteElementString("LogMaxSize", LogMaxSize.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("LogMaxCount", LogMaxCount.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("MinimumSeverity", MinimumSeverity.ToString());

                if (!string.IsNullOrWhiteSpace(EncryptionKey))
                {
                    writer.WriteElementString("EncryptionKey", EncryptionKey);
                }
                if (!string.IsNullOrWhiteSpace(InitializationVector))
                {
                    writer.WriteElementString("InitializationVector", InitializationVector);
                }

                WriteProxy(writer);
                WriteSmtp(writer);

                if (!string.IsNullOrEmpty(CompanyLogoImagePath))
                {
                    writer.WriteElementString("CompanyLogoImagePath", CompanyLogoImagePath);
                }
                if (!string.IsNullOrWhiteSpace(OrganizationName))
                {
                    writer.WriteElementString("OrganizationName", OrganizationName.Trim());
                }

                WriteNotifications(writer);

                writer.WriteElementString("ConfigMgrSUPSync", LaunchConfigManagerSupSync.ToString());
                writer.WriteElementString("LocalContentRepository", LocalContentRepository ?? string.Empty);
                if (!string.IsNullOrWhiteSpace(AdditionalContentRepository))
                {
                    writer.WriteElementString("AdditionalContentRepository", AdditionalContentRepository);
                }
                writer.WriteElementString("UseLocalContentRepositoryFirst", UseLocalContentRepositoryAsPrimarySource.ToString());
                writer.WriteElementString("DeleteLocalContentFile", DeleteLocalContentFile.ToString());
                writer.WriteElementString("DisableSelfUpdate", DisableSelfUpdate.ToString());
                writer.WriteElementString("AllowPreviewBuilds", AllowPreviewBuilds.ToString());
                if (!string.IsNullOrEmpty(TemporaryFolderLocation))
                {
                    writer.WriteElementString("TemporaryFolderLocation", TemporaryFolderLocation);
                }
                writer.WriteElementString("DisableSccmPublishing", DisableSccmFeature.ToString());
                writer.WriteElementString("DisableWsusPublishing", DisableWsusFeature.ToString());
                writer.WriteElementString("DisableIntunePublishing", DisableIntuneFeature.ToString());
                writer.WriteElementString("CveFilePath", CveFilePath ?? string.Empty);

                WriteScanSccm(writer);
                WriteConfigMgr(writer, productFlags);

                writer.WriteComment("  Updatable Applications  ");
                WritePatterns(writer, "SearchPatterns", UpdatableApplications, ProductType.WsusUpdate, productFlags);
                writer.WriteComment("  Custom Updatable Applications  ");
                WritePatterns(writer, "CustomSearchPatterns", CustomUpdatableApplications, ProductType.WsusUpdate, productFlags);

                WriteIntuneTenants(writer, productFlags);
                WriteCves(writer);

                writer.WriteComment("   Default Right-click options   ");
                writer.WriteStartElement("DefaultOptions");
                WriteDefaultOptionsIfAny(ref xmlWriter, DefaultRightClickOptionsForWsus, "WSUS");
                WriteDefaultOptionsIfAny(ref xmlWriter, DefaultRightClickOptionsForSccm, "SCCM");
                WriteDefaultOptionsIfAny(ref xmlWriter, DefaultRightClickOptionsForCustomSccm, "CustomSCCM");
                WriteDefaultOptionsIfAny(ref xmlWriter, DefaultRightClickOptionsForWinGetSccm, "WinGetSCCM");
                writer.WriteEndElement();

                writer.WriteEndElement();
                writer.WriteEndDocument();
                writer.Flush();
            }
        }

        private void WriteDefaultOptionsIfAny(ref XmlWriter writer, Dictionary<string, RightClickOptions> options, string target)
        {
            if (options != null && options.Any())
            {
                WriteDefaultOptions(ref writer, ref options, ref target);
            }
        }

        private void WriteProxy(XmlWriter writer)
        {
            writer.WriteStartElement("Proxy");
            writer.WriteAttributeString("method", ProxyMethod.ToString());
            // With no proxy only the method is kept.
            if (ProxyMethod != ProxyMethods.NoProxy)
            {
                writer.WriteStartElement("Server");
                writer.WriteAttributeString("name", ProxyUrl ?? string.Empty);
                writer.WriteAttributeString("port", ProxyPort.ToString(CultureInfo.InvariantCulture));
                writer.WriteEndElement();

                // Credentials are read back only for the authenticated method.
                if (ProxyMethod == ProxyMethods.ExpliciteProxyWithAuth)
                {
                    writer.WriteStartElement("Authentication");
                    writer.WriteAttributeString("login", ProxyLogin ?? string.Empty);
                    writer.WriteAttributeString("password", EncryptPassword(ProxyPassword));
                    writer.WriteEndElement();
                }
            }
            writer.WriteEndElement();
        }

        private void WriteSmtp(XmlWriter writer)
        {
            writer.WriteStartElement("Smtp");
            writer.WriteAttributeString("active", SendEmailReport.ToString());
            writer.WriteElementString("Sender", SmtpSender ?? string.Empty);
            writer.WriteElementString("Recipients", SmtpRecipients ?? string.Empty);
            writer.WriteElementString("CCRecipients", SmtpCCRecipients ?? string.Empty);

            writer.WriteStartElement("Server");
            writer.WriteAttributeString("authMethod", SmtpAuthMethod.ToString());
            writer.WriteAttributeString("login", SmtpLogin ?? string.Empty);
            writer.WriteAttributeString("password", EncryptPassword(SmtpPassword));
            writer.WriteAttributeString("port", SmtpPort.ToString(CultureInfo.InvariantCulture));
            writer.WriteAttributeString("tls", SmtpUseTLS.ToString());
            writer.WriteValue(SmtpServer ?? string.Empty);
            writer.WriteEndElement();

            writer.WriteElementString("NoEmailForManualSync", NoEmailForManualSync.ToString());
            writer.WriteElementString("UseModernEmailReport", UseModernEmailReport.ToString());
            writer.WriteElementString("AdditionalEmailBodyText", AdditionalEmailBodyText ?? string.Empty);
            writer.WriteElementString("EmailSubject", EmailSubject ?? string.Empty);

            writer.WriteStartElement("OAuth2");
            writer.WriteElementString("UseExistingAppRegistration", UseExistingAppRegistration.ToString());
            writer.WriteElementString("SelectedExistingAppRegistration", SelectedExistingAppRegistration ?? string.Empty);
            writer.WriteElementString("ClientId", OAuthClientId ?? string.Empty);
            writer.WriteElementString("ClientSecret", EncryptPassword(OAuthClientSecret));
            writer.WriteElementString("TenantId", OAuthTenantId ?? string.Empty);
            writer.WriteElementString("UseOAuthCertificateAuth", UseOAuthCertificateAuth.ToString());
            writer.WriteElementString("OAuthCertificateThumbprint", OAuthCertificateThumbprint ?? string.Empty);
            writer.WriteElementString("OAuthCertificateStoreName", OAuthCertificateStoreName ?? string.Empty);
            writer.WriteEndElement();

            writer.WriteEndElement();
        }

        private void WriteNotifications(XmlWriter writer)
        {
            // Each webhook carries its own target and level, so the root has no target.
            writer.WriteStartElement("Notifications");
            writer.WriteAttributeString("enable", WebhookNotifications.ToString());
            foreach (var item in NotificationWebhooks)
            {
                writer.WriteStartElement("WebHook");
                writer.WriteAttributeString("label", item.Label);
                writer.WriteAttributeString("notifyLevel", item.MessageCategory.ToString());
                writer.WriteAttributeString("target", item.MessagingSystem.ToString());
                writer.WriteAttributeString("IncludeAlertNotifications", item.IncludeAlertNotifications.ToString());
                writer.WriteAttributeString("IncludeUpdateNotifications", item.IncludeUpdateNotifications.ToString());
                writer.WriteAttributeString("IncludeConfigMgrNotifications", item.IncludeConfigMgrNotifications.ToString());
                writer.WriteAttributeString("IncludeIntuneAppNotifications", item.IncludeIntuneAppNotifications.ToString());
                writer.WriteAttributeString("IncludeIntuneUpdateNotifications", item.IncludeIntuneUpdateNotifications.ToString());
                writer.WriteAttributeString("PerProductNotifications", item.PerProductNotifications.ToString());
                writer.WriteElementString("URI", EncryptPassword(item.WebHook));
                // An empty list leaves its element out, which reads back as empty.
                WriteValueList(writer, "Tenants", "Tenant", item.Tenants.Select(t => t.Id.ToString()));
                WriteValueList(writer, "WsusProducts", "Product", item.WsusProducts);
                WriteValueList(writer, "ConfigMgrProducts", "Product", item.ConfigMgrProducts);
                WriteValueList(writer, "IntuneAppProducts", "Product", item.IntuneAppProducts);
                WriteValueList(writer, "IntuneUpdateProducts", "Product", item.IntuneUpdateProducts);
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private static void WriteValueList(XmlWriter writer, string listName, string itemName, IEnumerable<string> values)
        {
            var items = values?.ToList() ?? new List<string>();
            if (items.Count == 0)
            {
                return;
            }
            writer.WriteStartElement(listName);
            foreach (var value in items)
            {
                writer.WriteElementString(itemName, value);
            }
            writer.WriteEndElement();
        }

        private void WriteScanSccm(XmlWriter writer)
        {
            // Without both server and database names nothing of the scan connection is kept.
            if (string.IsNullOrEmpty(ScanSccmServerName) || string.IsNullOrEmpty(ScanSccmDatabaseName))
            {
                return;
            }
            writer.WriteStartElement("ScanSccm");
            writer.WriteAttributeString("Database", ScanSccmDatabaseName);
            writer.WriteAttributeString("AuthMethod", ScanSccmConnectionMethod.ToString());
            if (!string.IsNullOrEmpty(DeviceCollection))
            {
                writer.WriteAttributeString("DeviceCollection", DeviceCollection);
            }
            writer.WriteAttributeString("AutoEnrollUpdates", AutoEnrollUpdatesBasedOnSCCM.ToString());
            writer.WriteAttributeString("UpdateThreshold", AutoEnrollUpdatesThreshold.ToString(CultureInfo.InvariantCulture));
            writer.WriteAttributeString("AutoEnrollUnderThresholdAsMetadataOnly", AutoEnrollUnderThresholdAsMetadataOnly.ToString());
            writer.WriteAttributeString("AutoEnrollApplications", AutoEnrollApplicationsBasedOnSCCM.ToString());
            writer.WriteAttributeString("ApplicationThreshold", AutoEnrollApplicationsThreshold.ToString(CultureInfo.InvariantCulture));
            // Credentials are stored only for SQL authentication.
            if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser)
            {
                writer.WriteAttributeString("Password", EncryptPassword(ScanSccmPassword));
                writer.WriteAttributeString("Username", ScanSccmUsername ?? string.Empty);
            }
            writer.WriteValue(ScanSccmServerName);
            writer.WriteEndElement();
        }

        private void WriteConfigMgr(XmlWriter writer, List<ProductFlags> productFlags)
        {
            // The block is kept while the feature is off as long as a provider is set.
            if (!EnableSccmApplications && string.IsNullOrEmpty(SmsProviderName))
            {
                return;
            }
            writer.WriteComment("  Base Install  ");
            writer.WriteStartElement("AllowPackageCreation");
            writer.WriteAttributeString("SccmServer", (SmsProviderName ?? string.Empty).Trim());
            if (!string.IsNullOrWhiteSpace(SmsSiteId))
            {
                writer.WriteAttributeString("SiteId", EncryptPassword(SmsSiteId.Trim()));
            }
            if (!string.IsNullOrWhiteSpace(SmsBillingCollectionId))
            {
                writer.WriteAttributeString("SmsBillingCollectionId", SmsBillingCollectionId.Trim());
            }
            writer.WriteAttributeString("DistributeToAllDPs", DistributeToAllDPs.ToString());
            writer.WriteAttributeString("DelayAppUpgrade", DelayAppUpgrade.ToString(CultureInfo.InvariantCulture));
            writer.WriteAttributeString("EnableAppRetention", EnableAppRetention.ToString());
            writer.WriteAttributeString("AppRetentionRange", AppRetentionRange.ToString(CultureInfo.InvariantCulture));
            if (EnableAppRetention)
            {
                writer.WriteAttributeString("DeleteDeployments", AppRetentionDeleteDeployments.ToString());
            }
            writer.WriteValue(EnableSccmApplications.ToString());
            writer.WriteEndElement();

            if (MoveApplications)
            {
                writer.WriteStartElement("MoveApplications");
                writer.WriteAttributeString("ConsoleFolderPath", ConsoleFolderPath ?? string.Empty);
                writer.WriteEndElement();
            }

            writer.WriteElementString("SignDetectionScripts", SignDetectionScripts.ToString());
            if (!string.IsNullOrEmpty(ConfigMgrCodeSigningCertificateThumbprint))
            {
                writer.WriteStartElement("ConfigMgrCodeSigningCertificate");
                writer.WriteAttributeString("StoreName", ConfigMgrCodeSigningCertificateStoreName ?? string.Empty);
                writer.WriteValue(ConfigMgrCodeSigningCertificateThumbprint);
                writer.WriteEndElement();
            }
            writer.WriteElementString("PackageSourceFolder", (PackageSourceFolder ?? string.Empty).Trim());
            writer.WriteElementString("AllowAppTaskSequence", AllowAppTaskSequence.ToString());
            writer.WriteElementString("AllowDPFromSiteDefaultBoundary", AllowDPFromSiteDefaultBoundary.ToString());
            writer.WriteElementString("RemoveAdminCategoriesFromRetainedApps", RemoveAdminCategoriesFromRetainedApps.ToString());
            writer.WriteElementString("RemoveAppVersion", RemoveAppVersion.ToString());
            writer.WriteStartElement("SmsCredential");
            writer.WriteAttributeString("Login", SmsLogin ?? string.Empty);
            writer.WriteAttributeString("Password", EncryptPassword(SmsPassword));
            writer.WriteValue(SmsImpersonation.ToString());
            writer.WriteEndElement();
            writer.WriteElementString("PackageUpdateOption", PackageUpdateOption.ToString());

            if (DpGroupList.Count > 0)
            {
                writer.WriteStartElement("DistributionPointGroups");
                foreach (var dpGroup in DpGroupList)
                {
                    writer.WriteStartElement("DistributionPointGroup");
                    writer.WriteAttributeString("GroupName", dpGroup.Name);
                    if (!string.IsNullOrWhiteSpace(dpGroup.GroupId))
                    {
                        writer.WriteAttributeString("GroupId", dpGroup.GroupId);
                    }
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
            }

            writer.WriteComment("  Installable Applications  ");
            WritePatterns(writer, "Packages", InstallableApplications, ProductType.ConfigMgrApp, productFlags);
            writer.WriteComment("  Custom Installable Applications  ");
            WritePatterns(writer, "CustomPackages", CustomInstallableApplications, ProductType.ConfigMgrApp, productFlags);
            WritePatterns(writer, "WinGetPackages", WinGetInstallableApplications, ProductType.ConfigMgrApp, productFlags);
        }

        /// <summary>
        /// The flags of the previous file go to the pattern with the same ProductId, first match
        /// wins; a pattern without a match keeps its own flags.
        /// </summary>
        private static void WritePatterns(XmlWriter writer, string elementName, IEnumerable<SearchPattern> patterns, ProductType productType, List<ProductFlags> productFlags)
        {
            writer.WriteStartElement(elementName);
            foreach (var pattern in patterns ?? Enumerable.Empty<SearchPattern>())
            {
                var flags = productFlags?.FirstOrDefault(p => pattern.ProductId == p?.ObjectId);
                if (flags != null)
                {
                    pattern.UpdateFlags(flags);
                }
                pattern.WriteXmlFormattedPattern(writer, productType);
            }
            writer.WriteEndElement();
        }

        private void WriteIntuneTenants(XmlWriter writer, List<ProductFlags> productFlags)
        {
            // Once one tenant is worth keeping, every tenant is written.
            if (!IntuneTenants.Any(t => t.ShouldPersist()))
            {
                return;
            }
            writer.WriteComment("   Intune Publishing   ");
            writer.WriteStartElement("IntuneTenants");
            writer.WriteAttributeString("RetainCryptoInfo", RetainIntuneEncryptionInfo.ToString());
            writer.WriteAttributeString("GraphItemsPerPage", GraphItemsPerPage.ToString(CultureInfo.InvariantCulture));
            foreach (var tenant in IntuneTenants)
            {
                var auth = tenant.AuthenticationSettings;
                var publishing = tenant.PublishingSettings;
                writer.WriteStartElement("Tenant");
                writer.WriteAttributeString("Id", tenant.Id.ToString());
                if (tenant.EntraTenantId != Guid.Empty)
                {
                    writer.WriteAttributeString("EntraTenantId", tenant.EntraTenantId.ToString());
                }
                writer.WriteAttributeString("FriendlyName", auth.FriendlyName ?? string.Empty);
                writer.WriteAttributeString("IsFavorite", tenant.IsFavorite.ToString());
                if (!string.IsNullOrEmpty(tenant.IconRelativePath))
                {
                    writer.WriteAttributeString("IconRelativePath", tenant.IconRelativePath);
                }
                writer.WriteAttributeString("EnableApplications", tenant.EnableApplicationsPublishing.ToString());
                writer.WriteAttributeString("EnableUpdates", tenant.EnableUpdatesPublishing.ToString());
                writer.WriteAttributeString("AutoEnrollUpdatesBasedOnIntune", tenant.AutoEnrollUpdatesBasedOnScan.ToString());
                writer.WriteAttributeString("UpdateThresholdBasedOnIntune", tenant.UpdateThresholdBasedOnScan.ToString(CultureInfo.InvariantCulture));
                writer.WriteAttributeString("AutoEnrollApplicationsBasedOnIntune", tenant.AutoEnrollApplicationsBasedOnScan.ToString());
                writer.WriteAttributeString("ApplicationThresholdBasedOnIntune", tenant.ApplicationThresholdBasedOnScan.ToString(CultureInfo.InvariantCulture));

                writer.WriteElementString("ApplicationId", auth.ApplicationId ?? string.Empty);
                writer.WriteElementString("ApplicationSecret", EncryptPassword(auth.ApplicationSecret));
                writer.WriteStartElement("ApplicationCertificateThumbprint");
                writer.WriteAttributeString("StoreName", auth.ApplicationCertificateStoreName ?? string.Empty);
                writer.WriteAttributeString("Enabled", auth.UseCertificateAuth.ToString());
                writer.WriteValue(auth.ApplicationCertificateThumbprint ?? string.Empty);
                writer.WriteEndElement();
                writer.WriteElementString("Authority", auth.Authority ?? string.Empty);
                writer.WriteElementString("BaseUrl", auth.GraphBaseUrl ?? string.Empty);
                writer.WriteElementString("AuthenticationUrl", auth.AuthenticationUrl ?? string.Empty);
                if (!string.IsNullOrWhiteSpace(tenant.CompanyLogoPath))
                {
                    writer.WriteElementString("CompanyLogoPath", tenant.CompanyLogoPath);
                }

                writer.WriteElementString("SignDetectionScripts", publishing.SignDetectionScripts.ToString());
                writer.WriteStartElement("CodeSigningCertificateThumbprint");
                writer.WriteAttributeString("StoreName", publishing.CodeSigningCertificateStoreName ?? string.Empty);
                writer.WriteValue(publishing.CodeSigningCertificateThumbprint ?? string.Empty);
                writer.WriteEndElement();
                writer.WriteElementString("AllowAvailableUninstall", publishing.AllowAvailableUninstall.ToString());
                writer.WriteElementString("CopyAssignments", publishing.CopyAssignments.ToString());
                writer.WriteElementString("CopyRequirements", publishing.CopyRequirements.ToString());
                writer.WriteElementString("DeleteAssignments", publishing.DeleteAssignments.ToString());
                writer.WriteElementString("UpdateAppDependencies", publishing.UpdateAppDependencies.ToString());
                writer.WriteElementString("CopyAssignmentsApplications", publishing.CopyAssignmentsApplications.ToString());
                writer.WriteElementString("CopyAssignmentsUpdates", publishing.CopyAssignmentsUpdates.ToString());
                writer.WriteElementString("CopyRequirementsApplications", publishing.CopyRequirementsApplications.ToString());
                writer.WriteElementString("CopyRequirementsUpdates", publishing.CopyRequirementsUpdates.ToString());
                writer.WriteElementString("DeleteAssignmentsApplications", publishing.DeleteAssignmentsApplications.ToString());
                writer.WriteElementString("DeleteAssignmentsUpdates", publishing.DeleteAssignmentsUpdates.ToString());
                writer.WriteElementString("CopyDependenciesApplications", publishing.CopyDependenciesApplications.ToString());
                writer.WriteElementString("CopyDependenciesUpdates", publishing.CopyDependenciesUpdates.ToString());
                writer.WriteElementString("DeleteApp", publishing.DeleteApplications.ToString());
                writer.WriteElementString("RetainApp", publishing.ApplicationRetentionRange.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("DeleteUpdates", publishing.DeleteUpdates.ToString());
                writer.WriteElementString("RetainUpdates", publishing.UpdateRetentionRange.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("DelayApp", publishing.DelayApplications.ToString());
                writer.WriteElementString("ApplicationDelayRange", publishing.ApplicationDelayRange.ToString(CultureInfo.InvariantCulture));
                writer.WriteElementString("DelayUpdates", publishing.DelayUpdates.ToString());
                writer.WriteElementString("UpdateDelayRange", publishing.UpdateDelayRange.ToString(CultureInfo.InvariantCulture));
                if (publishing.MaxRunTime.HasValue)
                {
                    writer.WriteElementString("Win32MaxRuntime", publishing.MaxRunTime.Value.ToString(CultureInfo.InvariantCulture));
                }
                if (tenant.OrganizationName != null)
                {
                    writer.WriteElementString("OrganizationName", tenant.OrganizationName);
                }
                // These two flags are stored by presence alone.
                if (tenant.OverrideCompanyLogoPath)
                {
                    writer.WriteElementString("OverrideCompanyLogoPath", string.Empty);
                }
                if (tenant.OverrideEnduserNotificationLocalization)
                {
                    writer.WriteElementString("OverrideEnduserNotificationLocalization", string.Empty);
                }
                writer.WriteElementString("UpdateEspAssociation", publishing.UpdateEspAssociation.ToString());

                WritePatternsIfAny(writer, "Applications", tenant.EnabledApplications, ProductType.IntuneApp, productFlags);
                WritePatternsIfAny(writer, "CustomApplications", tenant.EnabledCustomApplications, ProductType.IntuneApp, productFlags);
                WritePatternsIfAny(writer, "Updates", tenant.EnabledUpdates, ProductType.IntuneUpdate, productFlags);
                WritePatternsIfAny(writer, "CustomUpdates", tenant.EnabledCustomUpdates, ProductType.IntuneUpdate, productFlags);
                WritePatternsIfAny(writer, "WinGetApplications", tenant.EnabledWinGetApplications, ProductType.IntuneApp, productFlags);
                WritePatternsIfAny(writer, "WinGetUpdates", tenant.EnabledWinGetUpdates, ProductType.IntuneUpdate, productFlags);
                WriteAutomaticDeploymentRules(writer, tenant);

                var xmlWriter = writer;
                writer.WriteStartElement("DefaultOptions");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForIntuneApps, "Intune Applications");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForCustomIntuneApps, "Custom Intune Applications");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForIntuneUpdates, "Intune Updates");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForCustomIntuneUpdates, "Custom Intune Updates");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForWinGetIntuneApps, "WinGet Intune Applications");
                WriteDefaultOptionsIfAny(ref xmlWriter, tenant.DefaultRightClickOptionsForWinGetIntuneUpdates, "WinGet Intune Updates");
                writer.WriteEndElement();

                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private static void WritePatternsIfAny(XmlWriter writer, string elementName, List<SearchPattern> patterns, ProductType productType, List<ProductFlags> productFlags)
        {
            if (patterns != null && patterns.Any())
            {
                WritePatterns(writer, elementName, patterns, productType, productFlags);
            }
        }

        private static void WriteAutomaticDeploymentRules(XmlWriter writer, Tenant tenant)
        {
            if (!tenant.AutomaticDeploymentRules.Any())
            {
                return;
            }
            writer.WriteComment("   Intune Automatic Deployment Rules  ");
            writer.WriteStartElement("AutomaticDeploymentRules");
            foreach (var deploymentRule in tenant.AutomaticDeploymentRules)
            {
                writer.WriteStartElement("DeploymentRule");
                writer.WriteAttributeString("Id", deploymentRule.Id.ToString());
                writer.WriteAttributeString("Name", deploymentRule.Name ?? string.Empty);
                writer.WriteAttributeString("Description", deploymentRule.Description ?? string.Empty);
                writer.WriteStartElement("Rules");
                // Disabled filters are not written; they read back disabled.
                foreach (var rule in deploymentRule.Rules.Where(r => r.Enabled))
                {
                    writer.WriteStartElement("Rule");
                    writer.WriteAttributeString("Type", rule.FilterType.ToString());
                    writer.WriteValue(rule.GetFilterValues());
                    writer.WriteEndElement();
                }
                writer.WriteEndElement();
                if (deploymentRule.Assignments != null && deploymentRule.Assignments.Items.Any())
                {
                    SearchPattern.WriteIntuneAssignments(writer, deploymentRule.Assignments);
                }
                writer.WriteEndElement();
            }
            writer.WriteEndElement();
        }

        private void WriteCves(XmlWriter writer)
        {
            writer.WriteComment("   CVEs to Import  ");
            writer.WriteStartElement("CveToImport");
            writer.WriteAttributeString("TotalCve", TotalCVECount.ToString(CultureInfo.InvariantCulture));
            writer.WriteAttributeString("CatalogCve", TotalCatalogCVECount.ToString(CultureInfo.InvariantCulture));
            writer.WriteAttributeString("WsusCve", TotalWsusCVECount.ToString(CultureInfo.InvariantCulture));
            foreach (var item in CveToImport.Values)
            {
                writer.WriteStartElement("Cve");
                writer.WriteAttributeString("VendorName", item.VendorName ?? string.Empty);
                writer.WriteAttributeString("VendorId", item.VendorId.ToString());
                writer.WriteAttributeString("ProductName", item.ProductName ?? string.Empty);
                writer.WriteAttributeString("ProductId", item.ProductId.ToString());
                writer.WriteAttributeString("PackageId", item.PackageId.ToString());
                writer.WriteEndElement();
            }
            writer.WriteEndElement();

            writer.WriteStartElement("UnknownCVEs");
            foreach (var unknownId in UnknownCVEs)
            {
                writer.WriteElementString("Cve", unknownId);
            }
            writer.WriteEndElement();
        }
    }
}
