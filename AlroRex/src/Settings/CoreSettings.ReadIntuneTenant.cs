/*
 * Reads one Intune tenant's configuration out of an XML settings element and builds a Tenant
 * object from it. GetIntuneTenant first reads the tenant's attributes, then walks each child
 * element, either setting a single value or handing the element to a helper that refills one of
 * the tenant's lists. Those helpers share one pattern: clear the target list, then add a
 * SearchPattern for each matching child, or add deployment rules and default option sets. After
 * the walk, per-target publishing flags that were not stored explicitly fall back to the older
 * combined flags. A separate helper removes repeated vendor and product pairs from a pattern list.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using TordeNia;
using TordeNia.Intune;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        /// <summary>
        /// Builds a Tenant from one tenant element. Anything missing from the XML keeps the default
        /// that new Tenant() gave it. Malformed Id and EntraTenantId values are recorded as tenant
        /// load errors and logged instead of thrown. Malformed values read through
        /// Convert.ToBoolean or Convert.ToInt32 throw FormatException or OverflowException, which
        /// leaves this method and goes to the caller. That includes the attributes and the simple
        /// child elements, but not the list sections, whose helpers catch their own errors.
        /// </summary>
        private Tenant GetIntuneTenant(XElement tenantElement)
        {
            var intuneTenant = new Tenant();
            // Records which per-target publishing elements were present, so the fallback after the
            // loop overwrites only flags the XML left unset. Only the eight per-target cases add
            // to this set.
            var publishingSettingsKeys = new HashSet<string>(StringComparer.OrdinalIgnoreCase);

            if (tenantElement.Attribute("Id") != null)
            {
                // When the Id does not parse as a Guid, nothing is assigned, so the tenant keeps
                // whatever Id new Tenant() gave it. That Id is the one the warning reports.
                var tenantId = tenantElement.Attribute("Id").Value;
                if (Guid.TryParse(tenantId, out var parsedTenantId))
                {
                    intuneTenant.Id = parsedTenantId;
                }
                else
                {
                    AppendTenantLoadError(intuneTenant, $"Invalid tenant Id '{tenantId}' in settings; a replacement Id was generated.");
                    _log?.LogWarning($"Intune tenant has a malformed Id '{tenantId}'. Generated replacement Id {intuneTenant.Id} and flagged the tenant with a load error.");
                }
            }
            // EntraTenantId follows the same rule as Id: a valid Guid is stored, and an invalid
            // one only adds a load error and a warning.
            if (tenantElement.Attribute("EntraTenantId") != null)
            {
                var tenantGuid = tenantElement.Attribute("EntraTenantId").Value;
                if (Guid.TryParse(tenantGuid, out var parsedEntraTenantId))
                {
                    intuneTenant.EntraTenantId = parsedEntraTenantId;
                }
                else
                {
                    AppendTenantLoadError(intuneTenant, $"Invalid Entra tenant Id '{tenantGuid}' in settings.");
                    _log?.LogWarning($"Intune tenant '{intuneTenant.Id}' has a malformed EntraTenantId '{tenantGuid}'. Flagged the tenant with a load error.");
                }
            }
            if (tenantElement.Attribute("FriendlyName") != null)
            {
                intuneTenant.AuthenticationSettings.FriendlyName = tenantElement.Attribute("FriendlyName").Value;
            }
            // IsFavorite uses TryParse, so a value other than true or false is skipped silently.
            // The Convert.ToBoolean reads below throw on such values instead.
            if (tenantElement.Attribute("IsFavorite") != null
                && bool.TryParse(tenantElement.Attribute("IsFavorite").Value, out var isFavorite))
            {
                intuneTenant.IsFavorite = isFavorite;
            }
            if (tenantElement.Attribute("IconRelativePath") != null)
            {
                intuneTenant.IconRelativePath = tenantElement.Attribute("IconRelativePath").Value;
            }
            if (tenantElement.Attribute("EnableApplications") != null)
            {
                // Convert.ToBoolean accepts only "True" or "False", in any case and with
                // surrounding white space allowed. For example "true" gives true, but "1" or "yes"
                // throws FormatException.
                intuneTenant.EnableApplicationsPublishing = Convert.ToBoolean(tenantElement.Attribute("EnableApplications").Value);
            }
            if (tenantElement.Attribute("EnableUpdates") != null)
            {
                intuneTenant.EnableUpdatesPublishing = Convert.ToBoolean(tenantElement.Attribute("EnableUpdates").Value);
            }
            if (tenantElement.Attribute("AutoEnrollUpdatesBasedOnIntune") != null)
            {
                // The XML attribute names end in BasedOnIntune, while the properties they fill end
                // in BasedOnScan. Both names must be kept as they are for existing files to load.
                intuneTenant.AutoEnrollUpdatesBasedOnScan = Convert.ToBoolean(tenantElement.Attribute("AutoEnrollUpdatesBasedOnIntune").Value);
            }
            if (tenantElement.Attribute("UpdateThresholdBasedOnIntune") != null)
            {
                // Convert.ToInt32 parses a decimal integer. For example "25" gives 25, while "" or
                // "2.5" throws FormatException.
                intuneTenant.UpdateThresholdBasedOnScan = Convert.ToInt32(tenantElement.Attribute("UpdateThresholdBasedOnIntune").Value);
            }
            if (tenantElement.Attribute("AutoEnrollApplicationsBasedOnIntune") != null)
            {
                intuneTenant.AutoEnrollApplicationsBasedOnScan = Convert.ToBoolean(tenantElement.Attribute("AutoEnrollApplicationsBasedOnIntune").Value);
            }
            if (tenantElement.Attribute("ApplicationThresholdBasedOnIntune") != null)
            {
                intuneTenant.ApplicationThresholdBasedOnScan = Convert.ToInt32(tenantElement.Attribute("ApplicationThresholdBasedOnIntune").Value);
            }

            // Only direct children are visited, in document order. If an element name appears
            // twice, the later element's value wins, except for the list sections, whose helpers
            // clear the list before filling it.
            foreach (var currentElement in tenantElement.Elements())
            {
                // LocalName drops any XML namespace, so children in any namespace match these
                // cases. The switch compares names exactly and is case sensitive. Names that match
                // no case are ignored.
                var nodeName = currentElement.Name.LocalName ?? "";

                switch (nodeName)
                {
                    case "ApplicationId":
                        // XElement.Value joins all descendant text, so the element should hold
                        // plain text and no child elements.
                        intuneTenant.AuthenticationSettings.ApplicationId =
                            (currentElement.Value);
                        break;

                    case "ApplicationSecret":
                        // The stored text is not kept as it is. It is passed through
                        // DecryptPassword, and that method's result is what the authentication
                        // settings hold.
                        intuneTenant.AuthenticationSettings.ApplicationSecret =
                            DecryptPassword(currentElement.Value);
                        break;

                    case "ApplicationCertificateThumbprint":
                        // The thumbprint is stored whether or not the element has attributes.
                        // UseCertificateAuth changes only when StoreName and Enabled are both
                        // present; otherwise it keeps its previous value.
                        intuneTenant.AuthenticationSettings.ApplicationCertificateThumbprint =
                            (currentElement.Value);
                        // Enabled is read only when StoreName is present.
                        if (currentElement.Attribute("StoreName") != null)
                        {
                            if (currentElement.Attribute("Enabled") != null)
                                intuneTenant.AuthenticationSettings.UseCertificateAuth =
                                    Convert.ToBoolean(
                                        currentElement.Attribute("Enabled").Value);
                            // The certificate store name comes from the same element's StoreName
                            // attribute and is set whenever that attribute exists.
                            intuneTenant.AuthenticationSettings.ApplicationCertificateStoreName =
                                currentElement.Attribute("StoreName").Value;
                        }
                        break;

                    case "AuthenticationUrl":
                        intuneTenant.AuthenticationSettings.AuthenticationUrl =
                            (currentElement.Value);
                        break;

                    case "Authority":
                        intuneTenant.AuthenticationSettings.Authority = (currentElement.Value);
                        break;

                    case "BaseUrl":
                        intuneTenant.AuthenticationSettings.GraphBaseUrl = currentElement.Value;
                        break;

                    case "CompanyLogoPath":
                        intuneTenant.CompanyLogoPath = currentElement.Value;
                        break;

                    case "SignDetectionScripts":
                        // SignDetectionScripts and the combined Copy and Delete flags below hold
                        // single booleans. The combined ones also act as fallbacks for the
                        // per-target flags after the loop.
                        intuneTenant.PublishingSettings.SignDetectionScripts =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "AllowAvailableUninstall":
                        intuneTenant.PublishingSettings.AllowAvailableUninstall =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "CopyAssignments":
                        intuneTenant.PublishingSettings.CopyAssignments =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "CopyRequirements":
                        intuneTenant.PublishingSettings.CopyRequirements =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "DeleteAssignments":
                        intuneTenant.PublishingSettings.DeleteAssignments =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    // Two element names, UpdateDependencies and UpdateAppDependencies, fill the
                    // same property. If both appear, the later one in the document wins, and that
                    // value also becomes the fallback for both CopyDependencies flags.
                    case "UpdateDependencies":
                        intuneTenant.PublishingSettings.UpdateAppDependencies =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "UpdateAppDependencies":
                        intuneTenant.PublishingSettings.UpdateAppDependencies =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    // This case and the seven after it record their key after reading the value. A
                    // flag read from the XML here is therefore never replaced by the combined
                    // fallback later.
                    case "CopyAssignmentsApplications":
                        intuneTenant.PublishingSettings.CopyAssignmentsApplications =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "CopyAssignmentsUpdates":
                        intuneTenant.PublishingSettings.CopyAssignmentsUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "CopyRequirementsApplications":
                        intuneTenant.PublishingSettings.CopyRequirementsApplications =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "CopyRequirementsUpdates":
                        intuneTenant.PublishingSettings.CopyRequirementsUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "DeleteAssignmentsApplications":
                        intuneTenant.PublishingSettings.DeleteAssignmentsApplications =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "DeleteAssignmentsUpdates":
                        intuneTenant.PublishingSettings.DeleteAssignmentsUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "CopyDependenciesApplications":
                        intuneTenant.PublishingSettings.CopyDependenciesApplications =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "CopyDependenciesUpdates":
                        intuneTenant.PublishingSettings.CopyDependenciesUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        publishingSettingsKeys.Add(currentElement.Name.LocalName);
                        break;

                    case "DeleteApp":
                        intuneTenant.PublishingSettings.DeleteApplications =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "RetainApp":
                        // RetainApp fills ApplicationRetentionRange, and RetainUpdates below fills
                        // UpdateRetentionRange. Both take the element's text as a decimal integer.
                        intuneTenant.PublishingSettings.ApplicationRetentionRange =
                            Convert.ToInt32(currentElement.Value);
                        break;

                    case "DeleteUpdates":
                        intuneTenant.PublishingSettings.DeleteUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "RetainUpdates":
                        intuneTenant.PublishingSettings.UpdateRetentionRange =
                            Convert.ToInt32(currentElement.Value);
                        break;

                    case "DelayApp":
                        intuneTenant.PublishingSettings.DelayApplications =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "ApplicationDelayRange":
                        intuneTenant.PublishingSettings.ApplicationDelayRange =
                            Convert.ToInt32(currentElement.Value);
                        break;

                    case "DelayUpdates":
                        intuneTenant.PublishingSettings.DelayUpdates =
                            Convert.ToBoolean(currentElement.Value);
                        break;

                    case "UpdateDelayRange":
                        intuneTenant.PublishingSettings.UpdateDelayRange =
                            Convert.ToInt32(currentElement.Value);
                        break;

                    case "Win32MaxRuntime":
                        // Win32MaxRuntime is read as an integer into MaxRunTime. No range check is
                        // made here, so zero or negative numbers are stored as read.
                        intuneTenant.PublishingSettings.MaxRunTime =
                            Convert.ToInt32(currentElement.Value);
                        break;

                    case "CodeSigningCertificateThumbprint":
                        intuneTenant.PublishingSettings.CodeSigningCertificateThumbprint =
                            (currentElement.Value);
                        // Unlike the authentication certificate, the code-signing store name has
                        // no Enabled attribute; StoreName is copied whenever it exists.
                        if (currentElement.Attribute("StoreName") != null)
                        {
                            intuneTenant.PublishingSettings.CodeSigningCertificateStoreName =
                                currentElement.Attribute("StoreName").Value;
                        }
                        break;

                    // The list sections are handed to helpers that catch and log their own errors.
                    // A bad entry inside one of them leaves the partly built list in place and
                    // does not stop this tenant from loading.
                    case "Applications":
                        SetIntuneApplications(currentElement, intuneTenant);
                        break;

                    case "CustomApplications":
                        SetIntuneCustomApplications(currentElement, intuneTenant);
                        break;

                    case "Updates":
                        SetIntuneUpdates(currentElement, intuneTenant);
                        break;

                    case "CustomUpdates":
                        SetIntuneCustomUpdates(currentElement, intuneTenant);
                        break;

                    case "WinGetApplications":
                        SetIntuneWinGetApplications(currentElement, intuneTenant);
                        break;

                    case "WinGetUpdates":
                        SetIntuneWinGetUpdates(currentElement, intuneTenant);
                        break;

                    case "AutomaticDeploymentRules":
                        SetIntuneADRs(currentElement, intuneTenant);
                        break;

                    case "UpdateEspAssociation":
                        // UpdateEspAssociation is a single boolean read with Convert.ToBoolean,
                        // like the other publishing flags.
                        intuneTenant.PublishingSettings.UpdateEspAssociation = Convert.ToBoolean(currentElement.Value);
                        break;
                    case "DefaultOptions":
                        // DefaultOptions can hold several Options children, one for each target
                        // list. Each child updates only the option set that its target attribute
                        // names.
                        SetIntuneDefaultOptions(currentElement, intuneTenant);
                        break;

                    case "OrganizationName":
                        intuneTenant.OrganizationName = currentElement.Value;
                        break;

                    // These two flags depend only on the element being present. Its text is
                    // ignored, so an empty element still sets the flag to true.
                    case "OverrideCompanyLogoPath":
                        intuneTenant.OverrideCompanyLogoPath = true;
                        break;

                    case "OverrideEnduserNotificationLocalization":
                        intuneTenant.OverrideEnduserNotificationLocalization = true;
                        break;
                }
            }

            // Backward compatibility for older configurations that only persisted the combined key.
            if (!publishingSettingsKeys.Contains("CopyAssignmentsApplications"))
                intuneTenant.PublishingSettings.CopyAssignmentsApplications = intuneTenant.PublishingSettings.CopyAssignments;
            // For example, if the XML holds only CopyAssignments set to true, both
            // CopyAssignmentsApplications and CopyAssignmentsUpdates become true. If it also holds
            // CopyAssignmentsApplications set to false, Applications stays false and Updates
            // becomes true. Because this step runs after the loop, element order does not matter.
            if (!publishingSettingsKeys.Contains("CopyAssignmentsUpdates"))
                intuneTenant.PublishingSettings.CopyAssignmentsUpdates = intuneTenant.PublishingSettings.CopyAssignments;
            if (!publishingSettingsKeys.Contains("CopyRequirementsApplications"))
                intuneTenant.PublishingSettings.CopyRequirementsApplications = intuneTenant.PublishingSettings.CopyRequirements;
            if (!publishingSettingsKeys.Contains("CopyRequirementsUpdates"))
                intuneTenant.PublishingSettings.CopyRequirementsUpdates = intuneTenant.PublishingSettings.CopyRequirements;
            if (!publishingSettingsKeys.Contains("DeleteAssignmentsApplications"))
                intuneTenant.PublishingSettings.DeleteAssignmentsApplications = intuneTenant.PublishingSettings.DeleteAssignments;
            if (!publishingSettingsKeys.Contains("DeleteAssignmentsUpdates"))
                intuneTenant.PublishingSettings.DeleteAssignmentsUpdates = intuneTenant.PublishingSettings.DeleteAssignments;
            // Both dependency flags fall back to UpdateAppDependencies, which either of the two
            // dependency element names may have set.
            if (!publishingSettingsKeys.Contains("CopyDependenciesApplications"))
                intuneTenant.PublishingSettings.CopyDependenciesApplications = intuneTenant.PublishingSettings.UpdateAppDependencies;
            if (!publishingSettingsKeys.Contains("CopyDependenciesUpdates"))
                intuneTenant.PublishingSettings.CopyDependenciesUpdates = intuneTenant.PublishingSettings.UpdateAppDependencies;

            // The tenant is returned even when load errors were appended. Those errors stay on the
            // object for the caller to inspect.
            return intuneTenant;
        }
        /// <summary>
        /// Keeps the first pattern for each Vendor and Product pair and drops later ones, keeping
        /// the original order. The list is changed in place, so any holder of this same list sees
        /// the result. Lists with zero or one entry are left untouched.
        /// </summary>
        private void RemoveDuplicates(List<SearchPattern> patterns)
        {
            if (patterns.Count > 1)
            {
                // Used only as a set of indices to drop. The values are always null.
                var removedIndices = new Dictionary<int, object>();

                // The outer loop stops at the second to last item because each item is compared
                // only with the items after it. An index already marked as a duplicate is skipped,
                // because its first copy has already marked the later copies.
                for (var i = 0; i <= patterns.Count - 2; i++)
                {
                    if (removedIndices.ContainsKey(i)) continue;

                    for (var ii = i + 1; ii <= patterns.Count - 1; ii++)
                    {
                        if (removedIndices.ContainsKey(ii)) continue;

                        // string.Compare without options compares with the current culture and is
                        // case sensitive. So "Acme" and "acme" count as different vendors, while
                        // two null vendors compare as equal.
                        if (string.Compare(patterns[i].Vendor, patterns[ii].Vendor) == 0 && string.Compare(patterns[i].Product, patterns[ii].Product) == 0)
                        {
                            // For example, with patterns [A/X, B/Y, A/X, A/X], index 0 marks
                            // indices 2 and 3. Index 1 finds nothing, and the rebuilt list is
                            // [A/X, B/Y].
                            removedIndices.Add(ii, null);
                        }
                    }
                }

                if (removedIndices.Count > 0)
                {
                    var newList = new List<SearchPattern>();
                    for (var i = 0; i <= patterns.Count - 1; i++)
                    {
                        if (!removedIndices.ContainsKey(i))
                        {
                            newList.Add(patterns[i]);
                        }
                    }
                    // The list is cleared and refilled rather than replaced, which keeps the
                    // caller's reference valid.
                    patterns.Clear();
                    patterns.AddRange(newList);
                }
            }
        }

        /// <summary>
        /// Refills EnabledApplications from the SearchPattern children of the Applications element.
        /// The list is cleared first, so this section replaces any patterns loaded before it.
        /// Children with other names are ignored.
        /// </summary>
        private void SetIntuneApplications(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledApplications.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        var patterns = intuneTenant.EnabledApplications;
                        // The list is passed by ref to SplitDualBinaryProduct, which adds the
                        // pattern, and then the list it leaves is written back to the tenant. This
                        // way, if the helper swaps the list, the tenant still holds the current
                        // one.
                        SplitDualBinaryProduct(searchPattern, ref patterns);
                        intuneTenant.EnabledApplications = patterns;
                    }
                }
            }
            catch (Exception ex)
            {
                // Only the exception message is logged. Patterns added before the failure stay in
                // the list, and the remaining children are not read.
                _log?.LogError("An error occurred while setting IntuneApplications: " + ex.Message);
            }
        }

        /// <summary>
        /// Custom application patterns are added directly, without going through
        /// SplitDualBinaryProduct, unlike the Applications and Updates sections.
        /// </summary>
        private void SetIntuneCustomApplications(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledCustomApplications.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        intuneTenant.EnabledCustomApplications.Add(searchPattern);
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting CustomIntuneApplications: " + ex.Message);
            }
        }

        /// <summary>
        /// Works like SetIntuneApplications, but for EnabledUpdates, including the same ref round
        /// trip through SplitDualBinaryProduct.
        /// </summary>
        private void SetIntuneUpdates(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledUpdates.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        var patterns = intuneTenant.EnabledUpdates;
                        SplitDualBinaryProduct(searchPattern, ref patterns);
                        intuneTenant.EnabledUpdates = patterns;
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting IntuneUpdates: " + ex.Message);
            }
        }

        /// <summary>
        /// Refills EnabledCustomUpdates by adding each SearchPattern child directly. A failure
        /// keeps the patterns read so far.
        /// </summary>
        private void SetIntuneCustomUpdates(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledCustomUpdates.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        intuneTenant.EnabledCustomUpdates.Add(searchPattern);
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting CustomIntuneUpdates: " + ex.Message);
            }
        }

        /// <summary>
        /// Refills EnabledWinGetApplications the same way, adding each SearchPattern child directly
        /// without splitting.
        /// </summary>
        private void SetIntuneWinGetApplications(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledWinGetApplications.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        intuneTenant.EnabledWinGetApplications.Add(searchPattern);
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting WinGetIntuneApplications: " + ex.Message);
            }
        }

        /// <summary>
        /// Refills EnabledWinGetUpdates from the WinGetUpdates element in the same way as the other
        /// WinGet section.
        /// </summary>
        private void SetIntuneWinGetUpdates(XElement currentElement, Tenant intuneTenant)
        {
            try
            {
                intuneTenant.EnabledWinGetUpdates.Clear();
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name == "SearchPattern")
                    {
                        var searchPattern = new SearchPattern(ele);
                        intuneTenant.EnabledWinGetUpdates.Add(searchPattern);
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting WinGetIntuneUpdates: " + ex.Message);
            }
        }
        /// <summary>
        /// Replaces the tenant's deployment rules with those parsed from the
        /// AutomaticDeploymentRules element.
        /// </summary>
        private void SetIntuneADRs(XElement currentElement, Tenant tenant)
        {
            try
            {
                tenant.AutomaticDeploymentRules.Clear();
                // All rules are parsed before any are added. If parsing throws, the exception is
                // logged and the list stays empty, because it was already cleared.
                var intuneADRs = GetIntuneAutomaticDeploymentRules(currentElement);
                tenant.AutomaticDeploymentRules.AddRange(intuneADRs);
            }
            catch (Exception e)
            {
                _log?.LogException("while settings IntuneADRs", e);
            }
        }

        /// <summary>
        /// Parses each DeploymentRule child into an IntuneDynamicAssignmentRule. This method
        /// catches nothing, so a missing Id, Name or Description attribute throws
        /// NullReferenceException. That exception reaches SetIntuneADRs and discards every rule in
        /// the section.
        /// </summary>
        private List<IntuneDynamicAssignmentRule> GetIntuneAutomaticDeploymentRules(XElement currentElement)
        {
            var adrModels = new List<IntuneDynamicAssignmentRule>();
            foreach (var ele in currentElement.Elements())
            {
                if (ele.Name == "DeploymentRule")
                {
                    // Id, Name and Description are required attributes, because their values are
                    // read without a null check.
                    var newAdr = new IntuneDynamicAssignmentRule(ele.Attribute("Id").Value)
                    {
                        Name = ele.Attribute("Name").Value,
                        Description = ele.Attribute("Description").Value
                    };

                    // A rule with no child elements keeps whatever Rules and Assignments its
                    // constructor created.
                    if (ele.HasElements && !ele.IsEmpty)
                    {
                        foreach (var dataEle in ele.Elements())
                        {
                            var nodeName = dataEle.Name.LocalName ?? "";
                            switch (nodeName)
                            {
                                case "Rules":
                                    if (dataEle.HasElements && !dataEle.IsEmpty)
                                    {
                                        // The rule's existing filter list is updated in place by
                                        // SetIntuneADRFilters and then assigned back to the rule.
                                        var rules = newAdr.Rules;
                                        SetIntuneADRFilters(rules, dataEle);
                                        newAdr.Rules = rules;
                                    }
                                    break;

                                case "IntuneAssignments":
                                    if (dataEle.HasElements && !dataEle.IsEmpty)
                                    {
                                        // Assignments are appended to the rule's existing Items,
                                        // using the parsing in SearchPattern.GetIntuneAssignments.
                                        newAdr.Assignments.Items.AddRange(SearchPattern
                                            .GetIntuneAssignments(dataEle));
                                    }
                                    break;
                            }
                        }
                    }

                    adrModels.Add(newAdr);
                }
            }

            return adrModels;
        }

        /// <summary>
        /// Sends each Options child to SetIntuneOptions. Other child names are ignored. The Options
        /// child with the last matching target takes effect, within whatever ReadDefaultOptions
        /// does with the values.
        /// </summary>
        private void SetIntuneDefaultOptions(XElement currentElement, Tenant newTenant)
        {
            try
            {
                foreach (var ele in currentElement.Elements())
                {
                    if (ele.Name.LocalName == "Options")
                    {
                        SetIntuneOptions(ele, newTenant);
                    }
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while setting Intune default options", e);
            }
        }

        /// <summary>
        /// Picks one of six default right-click option sets by the exact, case-sensitive text of
        /// the target attribute. It then lets ReadDefaultOptions fill that set and writes it back
        /// to the tenant. A target that matches none of the six is ignored without a log entry.
        /// </summary>
        private void SetIntuneOptions(XElement currentElement, Tenant newTenant)
        {
            try
            {
                // A missing target attribute throws NullReferenceException here, which the catch
                // below logs. The option sets are then left unchanged.
                var target = currentElement.Attribute("target").Value;
                if (target == "Intune Applications")
                {
                    // Each branch reads the current option set, passes it to ReadDefaultOptions,
                    // and assigns it back. The same pattern is repeated for each of the six
                    // targets.
                    var options = newTenant.DefaultRightClickOptionsForIntuneApps;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForIntuneApps = options;
                }
                else if (target == "Custom Intune Applications")
                {
                    var options = newTenant.DefaultRightClickOptionsForCustomIntuneApps;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForCustomIntuneApps = options;
                }
                else if (target == "Intune Updates")
                {
                    var options = newTenant.DefaultRightClickOptionsForIntuneUpdates;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForIntuneUpdates = options;
                }
                else if (target == "Custom Intune Updates")
                {
                    var options = newTenant.DefaultRightClickOptionsForCustomIntuneUpdates;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForCustomIntuneUpdates = options;
                }
                else if (target == "WinGet Intune Applications")
                {
                    var options = newTenant.DefaultRightClickOptionsForWinGetIntuneApps;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForWinGetIntuneApps = options;
                }
                else if (target == "WinGet Intune Updates")
                {
                    var options = newTenant.DefaultRightClickOptionsForWinGetIntuneUpdates;
                    ReadDefaultOptions(currentElement, options);
                    newTenant.DefaultRightClickOptionsForWinGetIntuneUpdates = options;
                }
            }
            catch (Exception e)
            {
                _log?.LogException("while setting Intune options", e);
            }
        }

        /// <summary>
        /// For each filter element, finds the first existing rule whose FilterType equals the
        /// element's Type attribute and loads that rule's values. Filter elements whose type
        /// matches no rule are skipped. New rules are never created, so only filter types already
        /// present in the list can be set.
        /// </summary>
        private void SetIntuneADRFilters(List<IntuneDynamicAssignmentFilter> rules, XElement filterList)
        {
            foreach (var filterEle in filterList.Elements())
            {
                foreach (var rule in rules)
                {
                    // The Type attribute is parsed again for each rule compared. Enum.Parse is
                    // case sensitive here and throws on an unknown name or a missing attribute. If
                    // the rule list is empty, the attribute is never read.
                    var type = (IntuneADRFilterType)Enum.Parse(typeof(IntuneADRFilterType), filterEle.Attribute("Type").Value);

                    if (type == rule.FilterType)
                    {
                        // The element text is split on commas without trimming. For example, "a,
                        // b" gives the items "a" and " b" (with a leading space). The break stops
                        // after the first matching rule.
                        SetIntuneADRFilterRule(rule, filterEle.Value.Split(',').ToList());
                        break;
                    }
                }
            }
        }

    }
}
