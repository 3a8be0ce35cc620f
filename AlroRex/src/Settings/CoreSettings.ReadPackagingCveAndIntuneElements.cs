/*
 * Copies values from settings XML elements onto CoreSettings properties, one handler per element,
 * covering package creation and the package update option, the ScanSccm connection, working
 * folders, CVE import lists and Intune tenants. Each handler reads its element's text, attributes
 * or children, converts them with the framework parse methods, and wraps the work in a try/catch
 * that logs through _log. Handlers whose catch carries the `when (!_throwOnLoadFailure)` filter
 * let the exception propagate when _throwOnLoadFailure is true; the others log every exception.
 * Properties assigned before a failure keep their new values, and later ones keep their old
 * values. DpGroupList, CveToImport, UnknownCVEs and IntuneTenants are cleared and then refilled,
 * except that SetIntuneOptions appends one tenant without clearing, so a later SetIntuneTenants
 * call removes it.
 */
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Xml.Linq;
using PackageUpdateOptions = PelbeFen.Enums.PackageUpdateOptions;
using ScanSccmAuthMethod = PelbeFen.Enums.ScanSccmAuthMethod;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        #region Application Settings

        /// <summary>
        /// Element text turns the feature on or off; the SccmServer, SiteId and
        /// SmsBillingCollectionId attributes are read in either case, while distribution, delay and
        /// retention attributes are read only when the text parses to true, so a disabled element
        /// leaves those properties unchanged.
        /// </summary>
        private void SetAllowPackageCreation(XElement currentElement)
        {
            try
            {
                // bool.Parse accepts "true" or "false" in any case with surrounding whitespace;
                // any other text, such as "1", throws here, and none of the attributes below are
                // read.
                EnableSccmApplications = bool.Parse(currentElement.Value);

                if (currentElement.Attribute("SccmServer") != null)
                {
                    SmsProviderName = currentElement.Attribute("SccmServer").Value.Trim();
                }

                if (currentElement.Attribute("SiteId") != null)
                {
                    // SiteId is stored encrypted and goes through the same DecryptPassword routine
                    // as the stored passwords.
                    string encryptedPayload = currentElement.Attribute("SiteId").Value.Trim();
                    SmsSiteId = DecryptPassword(encryptedPayload);
                }
                if (currentElement.Attribute("SmsBillingCollectionId") != null)
                {
                    SmsBillingCollectionId = currentElement.Attribute("SmsBillingCollectionId").Value.Trim();
                }

                if (EnableSccmApplications)
                {
                    // DistributeToAllDPs is required once the feature is enabled: a missing
                    // attribute makes `.Value` throw, so DelayAppUpgrade and the retention
                    // attributes are not read.
                    DistributeToAllDPs = bool.Parse(currentElement.Attribute("DistributeToAllDPs").Value);

                    if (currentElement.Attribute("DelayAppUpgrade") != null)
                    {
                        // Clamped to 0..32, so "-5" becomes 0, "40" becomes 32 and "10" stays 10;
                        // non-numeric text makes int.Parse throw.
                        DelayAppUpgrade = Math.Min(Math.Max(int.Parse(currentElement.Attribute("DelayAppUpgrade").Value), 0), 32);
                    }

                    if (currentElement.Attribute("EnableAppRetention") != null)
                    {
                        EnableAppRetention = bool.Parse(currentElement.Attribute("EnableAppRetention").Value);
                    }
                    if (currentElement.Attribute("AppRetentionRange") != null)
                    {
                        // Clamped to 0..DefaultLogLimit, so a negative count becomes 0;
                        // Convert.ToInt32 throws FormatException on non-numeric text.
                        AppRetentionRange = Math.Min(Math.Max(Convert.ToInt32(currentElement.Attribute("AppRetentionRange").Value), 0), DefaultLogLimit);
                    }
                    if (currentElement.Attribute("DeleteDeployments") != null)
                    {
                        AppRetentionDeleteDeployments = bool.Parse(currentElement.Attribute("DeleteDeployments").Value);
                    }
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting Allow Package Creation: {ex.Message}");
            }
        }
        /// <summary>
        /// The catch here has no filter, so a failure is logged even when _throwOnLoadFailure is
        /// set; the path is trimmed, unlike the backup and temporary folder paths.
        /// </summary>
        private void SetPackageSourceFolder(XElement currentElement)
        {
            try
            {
                PackageSourceFolder = currentElement.Value.Trim();
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Package Source Folder: {ex.Message}");
            }
        }
        private void SetSignDetectionScripts(XElement currentElement)
        {
            try
            {
                // Same bool.Parse rules as the package creation flag; on failure the previous
                // value stays.
                SignDetectionScripts = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SignDetectionScripts: {ex.Message}");
            }
        }
        /// <summary>
        /// Login and Password are required attributes: if either is missing, SmsImpersonation has
        /// already been set from the text, but the login or password properties that were not
        /// reached keep their old values.
        /// </summary>
        private void SetSmsCredential(XElement currentElement)
        {
            try
            {
                SmsImpersonation = bool.Parse(currentElement.Value);
                SmsLogin = currentElement.Attribute("Login").Value;
                // The stored password is encrypted and is decrypted before it is kept.
                SmsPassword = DecryptPassword(currentElement.Attribute("Password").Value);
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting Sms Credential: {ex.Message}");
            }
        }
        /// <summary>
        /// Maps the element text to a PackageUpdateOptions value by exact, case-sensitive
        /// comparison with the enum member names; unmatched text only logs a warning and leaves
        /// PackageUpdateOption unchanged.
        /// </summary>
        private void SetPackageUpdateOption(XElement currentElement)
        {
            try
            {
                switch (currentElement.Value)
                {
                    // Enum ToString yields the member name, so "CreateNewOne" matches here but
                    // "createnewone" falls through to the default branch.
                    case var value when value == PackageUpdateOptions.CreateNewOne.ToString():
                        PackageUpdateOption = PackageUpdateOptions.CreateNewOne;
                        break;
                    case var value when value == PackageUpdateOptions.UpdateAndDistribute.ToString():
                        PackageUpdateOption = PackageUpdateOptions.UpdateAndDistribute;
                        break;
                    case var value when value == PackageUpdateOptions.UpdateOnly.ToString():
                        // Migrate any stored UpdateOnly value to UpdateAndDistribute.
                        PackageUpdateOption = PackageUpdateOptions.UpdateAndDistribute;
                        break;
                    default:
                        _log?.LogWarning($"Unsupported PackageUpdateOption: {currentElement.Value}");
                        break;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Package Update Option: {ex.Message}");
            }
        }
        /// <summary>
        /// The list is cleared first, so an element with no children leaves DpGroupList empty; if a
        /// constructor throws partway through, the groups added before it remain.
        /// </summary>
        private void SetDpGroupList(XElement currentElement)
        {
            try
            {
                DpGroupList.Clear();

                if (currentElement.HasElements)
                {
                    foreach (var child in currentElement.Elements())
                    {
                        // IsEmpty is true only for a self-closing child such as `<G/>`; `<G></G>`
                        // takes this branch with an empty string as its value.
                        if (!child.IsEmpty)
                        {
                            DpGroupList.Add(new SmsDistributionPointGroup(child.Value));
                        }
                        else if (child.Attribute("GroupName") != null && child.Attribute("GroupId") != null)
                        {
                            // A self-closing child is added only when both GroupName and GroupId
                            // are present; a child missing either is skipped without a log entry.
                            DpGroupList.Add(new SmsDistributionPointGroup(child.Attribute("GroupName").Value, child.Attribute("GroupId").Value));
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Distribution Point Group: {ex.Message}");
            }
        }
        private void SetAllowPreviewBuilds(XElement currentElement)
        {
            try
            {
                // Failure leaves AllowPreviewBuilds at its previous value.
                AllowPreviewBuilds = bool.Parse(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Allow Preview Builds: {ex.Message}");
            }
        }
        #endregion Application Settings

        #region System Settings
        /// <summary>
        /// Element text is the server name; the Database and AuthMethod attributes are required,
        /// and a missing one makes `.Value` throw before any optional attribute is read.
        /// </summary>
        private void SetScanSccm(XElement currentElement)
        {
            try
            {
                ScanSccmServerName = currentElement.Value;
                ScanSccmDatabaseName = currentElement.Attribute("Database").Value;
                // Enum.Parse is case-sensitive and accepts a member name such as "SqlUser" or a
                // numeric string; an unknown name throws ArgumentException, while an undefined
                // number such as "99" is accepted and kept as that value.
                ScanSccmConnectionMethod = (ScanSccmAuthMethod)Convert.ToInt32(Enum.Parse(typeof(ScanSccmAuthMethod), currentElement.Attribute("AuthMethod").Value));
                // For any method other than SqlUser, the username and password are not read, so
                // any earlier values stay as they were.
                if (ScanSccmConnectionMethod == ScanSccmAuthMethod.SqlUser)
                {
                    // In SqlUser mode, Username and Password are required attributes; the password
                    // is decrypted before it is stored.
                    ScanSccmUsername = currentElement.Attribute("Username").Value;
                    ScanSccmPassword = DecryptPassword(currentElement.Attribute("Password").Value);
                }

                if (currentElement.Attribute("AutoEnrollUpdates") != null)
                {
                    // Convert.ToBoolean on a string follows the same rules as bool.Parse, so "yes"
                    // throws and ends the read for the later attributes.
                    AutoEnrollUpdatesBasedOnSCCM = Convert.ToBoolean(currentElement.Attribute("AutoEnrollUpdates").Value);
                }

                if (currentElement.Attribute("UpdateThreshold") != null)
                {
                    // Unlike DelayAppUpgrade, the threshold is not clamped, so any Int32 value,
                    // negative included, is stored as given.
                    AutoEnrollUpdatesThreshold = Convert.ToInt32(currentElement.Attribute("UpdateThreshold").Value);
                }

                if (currentElement.Attribute("AutoEnrollApplications") != null)
                {
                    AutoEnrollApplicationsBasedOnSCCM = Convert.ToBoolean(currentElement.Attribute("AutoEnrollApplications").Value);
                }

                if (currentElement.Attribute("ApplicationThreshold") != null)
                {
                    AutoEnrollApplicationsThreshold = Convert.ToInt32(currentElement.Attribute("ApplicationThreshold").Value);
                }

                if (currentElement.Attribute("AutoEnrollUnderThresholdAsMetadataOnly") != null)
                {
                    AutoEnrollUnderThresholdAsMetadataOnly = Convert.ToBoolean(currentElement.Attribute("AutoEnrollUnderThresholdAsMetadataOnly").Value);
                }

                if (currentElement.Attribute("DeviceCollection") != null)
                {
                    // The null check above already guarantees the attribute exists, so
                    // DeviceCollection receives its text, which may be empty.
                    DeviceCollection = currentElement.Attribute("DeviceCollection")?.Value;
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting ScanSccm: {ex.Message}");
            }
        }
        private void SetSettingsBackupLocation(XElement currentElement)
        {
            try
            {
                // Stored as written, without trimming.
                SettingsBackupFolder = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SettingsBackupFolder: {ex.Message}");
            }
        }
        private void SetTemporaryFolderLocation(XElement currentElement)
        {
            try
            {
                // Stored as written, without trimming.
                TemporaryFolderLocation = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting TemporaryFolderLocation: {ex.Message}");
            }
        }

        #endregion System Settings

        #region Import Settings
        private void SetCveFilePath(XElement currentElement)
        {
            try
            {
                CveFilePath = currentElement.Value;
            }
            catch (Exception ex)
            {
                // LogException receives the exception object itself, not only its message.
                _log?.LogException($"whide setting CveFilePath", ex);
            }
        }
        private void SetCsvFileLocation(XElement currentElement)
        {
            try
            {
                // The CSV location is stored as written.
                PublishingHistoryCsvFileLocation = currentElement.Value;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting CsvFileLocation: {ex.Message}");
            }
        }
        /// <summary>
        /// The dictionary is cleared and refilled from `Cve` children keyed by their PackageId
        /// Guid; children with any other name are ignored, and because the XName comparison
        /// includes the namespace, a `Cve` in a namespace does not match.
        /// </summary>
        private void SetCveToImport(XElement currentElement)
        {
            try
            {
                CveToImport.Clear();
                foreach (XElement node in currentElement.Elements())
                {
                    if (node.Name == "Cve")
                    {
                        // The inner try makes one malformed entry log and skip only that node, so
                        // the loop and the count attributes below still run.
                        try
                        {
                            // new Guid throws FormatException on malformed text, and a missing
                            // PackageId attribute makes `.Value` throw; either sends the node to
                            // the inner catch.
                            Guid packageId = new Guid(node.Attribute("PackageId").Value);
                            // When two nodes share a PackageId, the first one read is kept and the
                            // later one is dropped without logging.
                            if (!CveToImport.ContainsKey(packageId))
                            {
                                CveToImport.Add(packageId, new CvePatchInfo(node.Attribute("VendorName").Value,
                                                                            Guid.Parse((string)node.Attribute("VendorId")),
                                                                            node.Attribute("ProductName").Value,
                                                                            Guid.Parse((string)node.Attribute("ProductId")),
                                                                            new Guid(node.Attribute("PackageId").Value)));
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogException($"while creating a CVEPatchInfo from {node.ToString()}", ex);
                        }
                    }
                }

                // Read TotalCve from the element's attribute
                if (currentElement.Attribute("TotalCve") != null)
                {
                    // int.Parse failures go to the outer catch after CveToImport is already
                    // filled; for example, an invalid TotalCve leaves CatalogCve and WsusCve
                    // unread.
                    TotalCVECount = int.Parse(currentElement.Attribute("TotalCve").Value);
                }

                if (currentElement.Attribute("CatalogCve") != null)
                {
                    TotalCatalogCVECount = int.Parse(currentElement.Attribute("CatalogCve").Value);
                }

                if (currentElement.Attribute("WsusCve") != null)
                {
                    TotalWsusCVECount = int.Parse(currentElement.Attribute("WsusCve").Value);
                }

            }
            catch (Exception ex)
            {
                _log?.LogException($"while setting CveToImport.", ex);
            }
        }
        private void SetUnknownCVEs(XElement currentElement)
        {
            try
            {
                // Cleared before reading, so a document with no `Cve` children leaves the
                // collection empty; only the text of each `Cve` child is kept.
                UnknownCVEs.Clear();
                foreach (XElement node in currentElement.Elements())
                {
                    if (node.Name == "Cve")
                    {
                        try
                        {
                            UnknownCVEs.Add(node.Value);
                        }
                        catch { }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogException($"while setting UnknownCVEs.", ex);
            }
        }
        #endregion Import Settings

        #region Intune Settings
        /// <summary>
        /// True whenever the attribute exists, even if its value is an empty string; the caller's
        /// conversion then decides whether that value parses.
        /// </summary>
        private bool AttributeShouldProcess(XElement currentElement, string attributeName)
        {
            return !(currentElement.Attribute(attributeName) == null);
        }
        /// <summary>
        /// Builds one Tenant from a single element and appends it to IntuneTenants without clearing
        /// the list; attributes are read first, then each non-empty child, then product toggles
        /// that the file left out are seeded from their unified values.
        /// </summary>
        private void SetIntuneOptions(XElement currentElement)
        {
            try
            {
                Tenant t = new Tenant();
                // Tracks which per-product copy/delete fields appear in a settings file so they can be
                // seeded from the unified fields when they are absent. Case insensitive.
                var productSettingFields = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

                if (AttributeShouldProcess(currentElement, "Enable"))
                {
                    t.EnableApplicationsPublishing = Convert.ToBoolean(currentElement.Attribute("Enable").Value);
                }
                // Enable and EnableApplications set the same property, and EnableApplications is
                // checked second, so Enable="true" with EnableApplications="false" ends as false.
                if (AttributeShouldProcess(currentElement, "EnableApplications"))
                {
                    t.EnableApplicationsPublishing = Convert.ToBoolean(currentElement.Attribute("EnableApplications").Value);
                }
                if (AttributeShouldProcess(currentElement, "EnableUpdates"))
                {
                    t.EnableUpdatesPublishing = Convert.ToBoolean(currentElement.Attribute("EnableUpdates").Value);
                }
                if (AttributeShouldProcess(currentElement, "AutoEnrollUpdatesBasedOnIntune"))
                {
                    t.AutoEnrollUpdatesBasedOnScan = Convert.ToBoolean(currentElement.Attribute("AutoEnrollUpdatesBasedOnIntune").Value);
                }
                if (AttributeShouldProcess(currentElement, "UpdateThresholdBasedOnIntune"))
                {
                    t.UpdateThresholdBasedOnScan = Convert.ToInt32(currentElement.Attribute("UpdateThresholdBasedOnIntune").Value);
                }
                if (AttributeShouldProcess(currentElement, "AutoEnrollApplicationsBasedOnIntune"))
                {
                    t.AutoEnrollApplicationsBasedOnScan = Convert.ToBoolean(currentElement.Attribute("AutoEnrollApplicationsBasedOnIntune").Value);
                }
                if (AttributeShouldProcess(currentElement, "ApplicationThresholdBasedOnIntune"))
                {
                    t.ApplicationThresholdBasedOnScan = Convert.ToInt32(currentElement.Attribute("ApplicationThresholdBasedOnIntune").Value);
                }
                if (AttributeShouldProcess(currentElement, "FriendlyName"))
                {
                    // A name set here is kept, and InferFriendlyName runs near the end of the
                    // method.
                    t.AuthenticationSettings.FriendlyName = currentElement.Attribute("FriendlyName").Value;
                }
                if (currentElement.HasElements)
                {
                    foreach (var child in currentElement.Elements())
                    {
                        // Self-closing children are skipped entirely, so
                        // `<CopyAssignmentsUpdates/>` does not count as supplied and that toggle
                        // is seeded from its unified value.
                        if (!child.IsEmpty)
                        {
                            // The switch compares local names case-sensitively and ignores
                            // namespaces; names with no case are ignored without logging.
                            switch (child.Name.LocalName)
                            {
                                case "ApplicationId":
                                    t.AuthenticationSettings.ApplicationId = child.Value;
                                    break;
                                case "ApplicationSecret":
                                    // The secret is stored encrypted and decrypted here before
                                    // being kept on the tenant.
                                    t.AuthenticationSettings.ApplicationSecret = DecryptPassword(child.Value);
                                    break;
                                case "ApplicationCertificateThumbprint":
                                    t.AuthenticationSettings.ApplicationCertificateThumbprint = child.Value;

                                    // Certificate auth is enabled only when StoreName is present.
                                    // Without StoreName, only the thumbprint is set.
                                    if (child.Attribute("StoreName") != null)
                                    {
                                        // Enabled is read only when StoreName is present; without
                                        // StoreName an Enabled attribute is ignored and
                                        // UseCertificateAuth keeps its default.
                                        if (child.Attribute("Enabled") != null)
                                            t.AuthenticationSettings.UseCertificateAuth = Convert.ToBoolean(child.Attribute("Enabled").Value);
                                        t.AuthenticationSettings.ApplicationCertificateStoreName = child.Attribute("StoreName").Value;
                                    }
                                    break;
                                case "AuthenticationUrl":
                                    t.AuthenticationSettings.AuthenticationUrl = child.Value;
                                    break;
                                case "Authority":
                                    t.AuthenticationSettings.Authority = child.Value;
                                    break;
                                case "BaseUrl":
                                    t.AuthenticationSettings.GraphBaseUrl = child.Value;
                                    break;
                                case "SearchPattern":
                                    // Each SearchPattern child is appended straight to
                                    // EnabledApplications, so patterns that come before an
                                    // Applications child are included in its duplicate removal and
                                    // later ones are not.
                                    t.EnabledApplications.Add(new SearchPattern(child));
                                    break;
                                case "SignDetectionScripts":
                                    t.PublishingSettings.SignDetectionScripts = Convert.ToBoolean(child.Value);
                                    break;
                                case "UpdateEspAssociation":
                                    t.PublishingSettings.UpdateEspAssociation = Convert.ToBoolean(child.Value);
                                    break;
                                case "AllowAvailableUninstall":
                                    t.PublishingSettings.AllowAvailableUninstall = Convert.ToBoolean(child.Value);
                                    break;
                                case "CopyAssignments":
                                    t.PublishingSettings.CopyAssignments = Convert.ToBoolean(child.Value);
                                    break;
                                case "CopyRequirements":
                                    t.PublishingSettings.CopyRequirements = Convert.ToBoolean(child.Value);
                                    break;
                                case "DeleteAssignments":
                                    t.PublishingSettings.DeleteAssignments = Convert.ToBoolean(child.Value);
                                    break;
                                case "UpdateDependencies":
                                    // UpdateDependencies and UpdateAppDependencies write the same
                                    // property, so whichever child comes later in the element
                                    // wins.
                                    t.PublishingSettings.UpdateAppDependencies = Convert.ToBoolean(child.Value);

                                    break;
                                case "UpdateAppDependencies":
                                    t.PublishingSettings.UpdateAppDependencies = Convert.ToBoolean(child.Value);
                                    break;
                                case "CopyAssignmentsApplications":
                                    t.PublishingSettings.CopyAssignmentsApplications = Convert.ToBoolean(child.Value);
                                    // Recording the local name here stops the seeding step below
                                    // from overwriting this explicit value with the unified
                                    // CopyAssignments value.
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "CopyAssignmentsUpdates":
                                    t.PublishingSettings.CopyAssignmentsUpdates = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "CopyRequirementsApplications":
                                    t.PublishingSettings.CopyRequirementsApplications = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "CopyRequirementsUpdates":
                                    t.PublishingSettings.CopyRequirementsUpdates = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "DeleteAssignmentsApplications":
                                    t.PublishingSettings.DeleteAssignmentsApplications = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "DeleteAssignmentsUpdates":
                                    t.PublishingSettings.DeleteAssignmentsUpdates = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "CopyDependenciesApplications":
                                    t.PublishingSettings.CopyDependenciesApplications = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "CopyDependenciesUpdates":
                                    t.PublishingSettings.CopyDependenciesUpdates = Convert.ToBoolean(child.Value);
                                    productSettingFields.Add(child.Name.LocalName);
                                    break;
                                case "DeleteApp":
                                    t.PublishingSettings.DeleteApplications = Convert.ToBoolean(child.Value);
                                    break;
                                case "RetainApp":
                                    t.PublishingSettings.ApplicationRetentionRange = Convert.ToInt32(child.Value);
                                    break;
                                case "DeleteUpdates":
                                    t.PublishingSettings.DeleteUpdates = Convert.ToBoolean(child.Value);
                                    break;
                                case "RetainUpdates":
                                    t.PublishingSettings.UpdateRetentionRange = Convert.ToInt32(child.Value);
                                    break;
                                case "DelayApp":
                                    t.PublishingSettings.DelayApplications = Convert.ToBoolean(child.Value);
                                    break;
                                case "ApplicationDelayRange":
                                    t.PublishingSettings.ApplicationDelayRange = Convert.ToInt32(child.Value);
                                    break;
                                case "DelayUpdates":
                                    t.PublishingSettings.DelayUpdates = Convert.ToBoolean(child.Value);
                                    break;
                                case "UpdateDelayRange":
                                    t.PublishingSettings.UpdateDelayRange = Convert.ToInt32(child.Value);
                                    break;
                                case "Win32MaxRuntime":
                                    t.PublishingSettings.MaxRunTime = Convert.ToInt32(child.Value);
                                    break;
                                case "DisableSccmPublishing":
                                    // These three Disable flags are properties of the whole
                                    // CoreSettings, not of the tenant, so when several tenant
                                    // elements are read, the last one to supply a flag decides it.
                                    DisableSccmFeature = Convert.ToBoolean(child.Value);
                                    break;
                                case "DisableWsusPublishing":
                                    DisableWsusFeature = Convert.ToBoolean(child.Value);
                                    break;
                                case "DisableIntunePublishing":
                                    DisableIntuneFeature = Convert.ToBoolean(child.Value);
                                    break;
                                case "CodeSigningCertificateThumbprint":
                                    // The thumbprint is always stored; the store name is set only
                                    // when the StoreName attribute exists, otherwise it keeps its
                                    // default.
                                    t.PublishingSettings.CodeSigningCertificateThumbprint = child.Value;

                                    if (child.Attribute("StoreName") != null)
                                    {
                                        t.PublishingSettings.CodeSigningCertificateStoreName = child.Attribute("StoreName").Value;
                                    }
                                    break;
                                case "Applications":
                                    // Attributes are read before children, so
                                    // AutoEnrollApplicationsBasedOnIntune from the element already
                                    // decides here whether duplicates are removed after the
                                    // application list is built.
                                    SetIntuneApplications(child, t);
                                    if (t.AutoEnrollApplicationsBasedOnScan)
                                    {
                                        RemoveDuplicates(t.EnabledApplications);
                                    }
                                    break;
                                case "CustomApplications":
                                    SetIntuneCustomApplications(child, t);
                                    break;

                                case "Updates":
                                    SetIntuneUpdates(child, t);
                                    // Duplicates in EnabledUpdates are removed only when update
                                    // auto-enrollment was switched on by the element's attributes.
                                    if (t.AutoEnrollUpdatesBasedOnScan)
                                    {
                                        RemoveDuplicates(t.EnabledUpdates);
                                    }
                                    break;
                                case "CustomUpdates":
                                    SetIntuneCustomUpdates(child, t);
                                    break;
                                case "WinGetApplications":
                                    SetIntuneWinGetApplications(child, t);
                                    break;
                                case "WinGetUpdates":
                                    SetIntuneWinGetUpdates(child, t);
                                    break;

                                case "AutomaticDeploymentRules":
                                    // The ADR child is passed to its own reader together with the
                                    // tenant being built.
                                    SetIntuneADRs(child, t);
                                    break;

                            }
                        }
                    }
                }

                // Forward-populate any product-specific toggles that are absent in the file
                // from their unified values.
                if (!productSettingFields.Contains("CopyAssignmentsApplications"))
                {
                    t.PublishingSettings.CopyAssignmentsApplications = t.PublishingSettings.CopyAssignments;
                }
                if (!productSettingFields.Contains("CopyAssignmentsUpdates"))
                {
                    t.PublishingSettings.CopyAssignmentsUpdates = t.PublishingSettings.CopyAssignments;
                }
                if (!productSettingFields.Contains("CopyRequirementsApplications"))
                {
                    t.PublishingSettings.CopyRequirementsApplications = t.PublishingSettings.CopyRequirements;
                }
                if (!productSettingFields.Contains("CopyRequirementsUpdates"))
                {
                    t.PublishingSettings.CopyRequirementsUpdates = t.PublishingSettings.CopyRequirements;
                }
                if (!productSettingFields.Contains("DeleteAssignmentsApplications"))
                {
                    t.PublishingSettings.DeleteAssignmentsApplications = t.PublishingSettings.DeleteAssignments;
                }
                if (!productSettingFields.Contains("DeleteAssignmentsUpdates"))
                {
                    t.PublishingSettings.DeleteAssignmentsUpdates = t.PublishingSettings.DeleteAssignments;
                }
                // Dependency toggles are seeded from UpdateAppDependencies, which either the
                // UpdateDependencies or the UpdateAppDependencies child can set.
                if (!productSettingFields.Contains("CopyDependenciesApplications"))
                {
                    t.PublishingSettings.CopyDependenciesApplications = t.PublishingSettings.UpdateAppDependencies;
                }
                if (!productSettingFields.Contains("CopyDependenciesUpdates"))
                {
                    t.PublishingSettings.CopyDependenciesUpdates = t.PublishingSettings.UpdateAppDependencies;
                }

                // If friendly name was not set in the settings file, try to infer it
                t.AuthenticationSettings.InferFriendlyName();

                // The tenant is added only if every step above succeeded; any exception skips this
                // line, so a partly read tenant is never added.
                IntuneTenants.Add(t);
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting IntuneOptions: {ex.Message}");
            }
        }
        /// <summary>
        /// Reads the list-wide attributes, then rebuilds IntuneTenants from the child elements
        /// through GetIntuneTenant, keeping only the tenants whose ShouldPersist returns true.
        /// </summary>
        private void SetIntuneTenants(XElement currentElement)
        {
            try
            {
                if (currentElement.Attribute("RetainCryptoInfo") != null)
                {
                    // If this conversion throws and the exception is swallowed, the Clear below is
                    // not reached and the previously loaded tenants stay in the list.
                    RetainIntuneEncryptionInfo = Convert.ToBoolean(currentElement.Attribute("RetainCryptoInfo").Value);
                }
                // TryParse makes non-numeric text leave GraphItemsPerPage unchanged without
                // throwing; a parsed value is clamped to
                // GraphItemsPerPageMin..GraphItemsPerPageMax.
                if (currentElement.Attribute("GraphItemsPerPage") != null && int.TryParse(currentElement.Attribute("GraphItemsPerPage").Value, out int graphItemsPerPage))
                {
                    GraphItemsPerPage = Math.Min(GraphItemsPerPageMax, Math.Max(GraphItemsPerPageMin, graphItemsPerPage));
                }

                // Clearing happens only after the attributes are read, so the list is replaced,
                // not merged, on each successful call.
                IntuneTenants.Clear();

                // Setting Options per Tenant
                foreach (var node in currentElement.Elements())
                {
                    // Per-node try/catch keeps the remainder of the loop running when a single
                    // tenant node cannot be read.
                    try
                    {
                        Tenant t = GetIntuneTenant(node);
                        // A tenant that ShouldPersist rejects is dropped with a debug log entry
                        // instead of being added.
                        if (t.ShouldPersist())
                        {
                            IntuneTenants.Add(t);
                        }
                        else
                        {
                            _log?.LogDebug($"Skipping Intune tenant '{t.Id}' read from settings: it holds no operator-entered authentication data and no product selections.");
                        }
                    }
                    catch (Exception perTenantEx) when (!_throwOnLoadFailure)
                    {
                        // When _throwOnLoadFailure is true, the inner filter does not match and
                        // the outer filter does not match either, so the first bad tenant ends the
                        // whole load.
                        _log?.LogError($"An error occurred while reading a tenant node{DescribeTenantElement(node)}: {perTenantEx.Message}");
                    }
                }
            }
            catch (Exception ex) when (!_throwOnLoadFailure)
            {
                _log?.LogError($"An error occurred while setting IntuneTenants: {ex.Message}");
            }
        }

        /// <summary>
        /// Builds a log-safe identifier for a tenant element, preferring the friendly name and
        /// falling back to the tenant id. Returns an empty string when neither is present so the
        /// caller's message reads naturally either way.
        /// </summary>
        private static string DescribeTenantElement(XElement tenantElement)
        {
            // Null-conditional access makes a null element or missing attributes give null, which
            // the whitespace checks below treat as absent.
            string friendlyName = tenantElement?.Attribute("FriendlyName")?.Value;
            string id = tenantElement?.Attribute("Id")?.Value;

            bool hasName = !string.IsNullOrWhiteSpace(friendlyName);
            bool hasId = !string.IsNullOrWhiteSpace(id);

            // Examples: name "Contoso" and id "42" give " ('Contoso', Id 42)", a name alone gives
            // " ('Contoso')", and an id alone gives " (Id 42)"; the leading space lets the result
            // be appended directly after "tenant node".
            if (hasName && hasId)
            {
                return $" ('{friendlyName}', Id {id})";
            }
            if (hasName)
            {
                return $" ('{friendlyName}')";
            }
            if (hasId)
            {
                return $" (Id {id})";
            }
            return string.Empty;
        }

        /// <summary>
        /// A null tenant or an empty message changes nothing; otherwise the message is appended to
        /// any earlier one with a single space, so "A" then "B" gives "A B".
        /// </summary>
        private static void AppendTenantLoadError(Tenant tenant, string message)
        {
            if (tenant is null || string.IsNullOrEmpty(message))
            {
                return;
            }

            tenant.LoadErrorMessage = string.IsNullOrEmpty(tenant.LoadErrorMessage)
                ? message
                : tenant.LoadErrorMessage + " " + message;
        }
        #endregion Intune Settings

    }
}
