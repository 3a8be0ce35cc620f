/*
 * Restores Intune automatic deployment rules (ADRs) into this settings object's tenants from older
 * backup CAB files. It also holds static helpers that turn the current culture's date format into
 * a glob for backup file names, and that find or edit elements in settings XML. RestoreIntuneAdr
 * looks in the Backup folder beside SettingsPath and keeps files whose name stamp is before a
 * cutoff. It extracts up to five of them in sorted order into a temp folder, loads each as a
 * CoreSettings, and appends the ADRs that are missing per tenant. Two registry values record the
 * outcome, so a later call skips once both exist. GetSearchPatternParentPath gives both Find
 * methods their container XPath, and the MoveToElement overloads move a forward-only XmlReader, so
 * callers must search in document order.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia.Interfaces;
using System.Xml;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        /// <summary>
        /// The _restoringIntuneAdr flag is set before any work and cleared in the outer finally, so
        /// a call that arrives while a restore is running on this instance returns at once.
        /// </summary>
        private void RestoreIntuneAdr()
        {
            // Without a file path there is no Backup folder to search, so this exits before
            // touching the registry, and the flags stay unset.
            if (string.IsNullOrWhiteSpace(SettingsPath))
            {
                _log?.LogDebug("Skipping Intune ADR restore because this CoreSettings instance has no settings file path (stream-loaded).");
                return;
            }
            if (_restoringIntuneAdr)
                return;

            // Declared outside the try so the outer finally can tell whether publishing was
            // enabled. Every return before the check below leaves it false, so no flag is written
            // on those paths.
            var publishingEnabled = false;
            try
            {
                _restoringIntuneAdr = true;

                // Only relevant if updates publishing is enabled for at least one tenant
                publishingEnabled = IntuneTenants.Any(t => t.EnableUpdatesPublishing);
                // When no tenant publishes updates, neither registry value is written, so the
                // restore is tried again on a later call after publishing is turned on.
                if (!publishingEnabled)
                    return;

                // Check if restore was already performed
                if (_velverenRegistryProvider.IsValueExist(INTUNE_ADR_RESTORE_REGISTRY_KEY) && _velverenRegistryProvider.IsValueExist(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY))
                {
                    // Both values must exist to skip. If only one is present, the whole restore
                    // runs again and the outer finally fills in whichever value is still absent.
                    _log?.LogDebug("Intune ADR restore was already performed previously. Skipping.");
                    return;
                }

                _log?.LogInformation("Attempting to restore Intune ADRs from a backup settings file.");

                // The backup folder is a sibling of the settings file: for a settings file in
                // folder X, the search is in X\Backup.
                var currentSettingsDir = new FileInfo(SettingsPath).DirectoryName;
                var backupDir = Path.Combine(currentSettingsDir, "Backup");

                if (!Directory.Exists(backupDir))
                {
                    _log?.LogWarning($"Backup directory not found at {backupDir}. Cannot restore Intune ADRs.");
                    // Writing "0" to both values marks the restore as done with nothing restored,
                    // so the existence check above skips it on every later call.
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                    return;
                }

                // Find candidate backup CAB files
                var candidates = new List<SettingsFile>();
                var directory = new DirectoryInfo(backupDir);
                foreach (var file in directory.GetFiles("Settings*.cab"))
                {
                    try
                    {
                        var nameWithoutExt = Path.GetFileNameWithoutExtension(file.Name);
                        // A plain "Settings.cab" has no stamp after the prefix and is passed over
                        // without a log line.
                        if (nameWithoutExt.Length > "Settings".Length)
                        {
                            var datePart = nameWithoutExt.Substring("Settings".Length);
                            // File names cannot hold colons, so underscores are turned back into
                            // colons before the stamp is parsed with the sortable "s" pattern
                            // (yyyy-MM-ddTHH:mm:ss). A name in any other layout fails
                            // TryParseExact and is only logged.
                            datePart = datePart.Replace('_', ':');
                            if (DateTime.TryParseExact(datePart, "s", CultureInfo.InvariantCulture, DateTimeStyles.None, out var fileDate))
                            {
                                // Both sides are cut to .Date, so the time of day is ignored, and
                                // a backup stamped on the cutoff day itself is not a candidate.
                                if (fileDate.Date < INTUNE_ADR_RESTORE_BACKUP_CUTOFF_DATE.Date)
                                    candidates.Add(new SettingsFile(file.FullName, fileDate));
                            }
                            else
                            {
                                _log?.LogInformation($"Could not parse datetime from backup filename: {file.Name}. Skipping.");
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        // An exception on one file skips only that file; the scan goes on with the
                        // rest.
                        _log?.LogInformation($"Ignoring {file.FullName} while attempting Intune ADR restore. {ex.Message}");
                    }
                }

                if (candidates.Count == 0)
                {
                    _log?.LogWarning("No suitable backup CAB files found before the install date. Cannot restore Intune ADRs.");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                    return;
                }

                // Sort and cap how many we examine
                candidates.Sort();
                // The order comes from SettingsFile's own comparison. Take(5) keeps the first five
                // in that order, and any later candidates are never examined.
                var toCheck = candidates.Take(5).ToList();
                _log?.LogInformation($"Found {candidates.Count} backup CAB file(s) before the install date. Will check up to {toCheck.Count}.");

                // A GUID-named folder under the temp path is reused for every candidate, so two
                // runs never share an extraction folder.
                var tempExtractRoot = Path.Combine(Path.GetTempPath(), $"VelverenAdrRestore_{Guid.NewGuid():N}");

                try
                {
                    foreach (var candidate in toCheck)
                    {
                        try
                        {
                            _log?.LogInformation($"Checking backup {candidate.Path} for Intune ADRs.");
                            // The folder is emptied before each extraction, so a Settings file
                            // left by an earlier CAB cannot be taken for the current backup's
                            // file.
                            if (Directory.Exists(tempExtractRoot))
                                Directory.Delete(tempExtractRoot, true);

                            FileSystem.UncompressCabinetFile(candidate.Path, tempExtractRoot);

                            // The settings file is expected at the root of the extracted tree
                            // under DefaultSettingsFilename; a CAB without it is skipped.
                            var backupSettingsFile = Path.Combine(tempExtractRoot, DefaultSettingsFilename);
                            if (!File.Exists(backupSettingsFile))
                            {
                                _log?.LogInformation($"Settings.xml not found in {candidate.Path}. Skipping.");
                                continue;
                            }

                            // Load the backup settings with the same crypto provider
                            var backupSettings = new CoreSettings(backupSettingsFile, _cryptoProvider, false);

                            // A backup with no ADRs in any tenant is skipped before the per-tenant
                            // work, and the next candidate is tried.
                            var backupHasAdrs = backupSettings.IntuneTenants.Any(t => t.AutomaticDeploymentRules.Count > 0);
                            if (!backupHasAdrs)
                            {
                                _log?.LogInformation($"No Intune ADRs found in backup {candidate.Path}. Trying next backup.");
                                continue;
                            }

                            // Restore missing ADRs into the current tenant configuration
                            var anyChanges = false;
                            var restoredCount = 0;
                            var restoredClassificationCount = 0;
                            foreach (var currentTenant in IntuneTenants)
                            {
                                var tenantLabel = $"'{currentTenant.AuthenticationSettings.FriendlyName}' (Id: {currentTenant.Id})";
                                // Tenants are matched by Id. A tenant that exists only in the
                                // backup is never added, and a current tenant missing from the
                                // backup is left as it is.
                                var backupTenant = backupSettings.IntuneTenants.FirstOrDefault(t => t.Id == currentTenant.Id);
                                if (backupTenant == null)
                                {
                                    _log?.LogDebug($"Tenant {tenantLabel} not found in backup {candidate.Path}. Skipping.");
                                    continue;
                                }

                                _log?.LogDebug($"Tenant {tenantLabel}: current settings has {currentTenant.AutomaticDeploymentRules.Count} ADR(s), " +
                                               $"backup has {backupTenant.AutomaticDeploymentRules.Count} ADR(s).");

                                // ADRs are matched by Id. For example, if the current tenant has
                                // {A, B} and the backup has {A, B, C}, then missingAdrs is [C];
                                // ADRs present in both are never overwritten.
                                var currentAdrIds = new HashSet<Guid>(currentTenant.AutomaticDeploymentRules.Select(a => a.Id));
                                var missingAdrs = backupTenant.AutomaticDeploymentRules.Where(a => !currentAdrIds.Contains(a.Id)).ToList();
                                _log?.LogDebug($"Tenant {tenantLabel}: {missingAdrs.Count} ADR(s) in backup are absent from current settings.");

                                // This loop only logs each backup ADR's state; it changes nothing.
                                foreach (var backupAdr in backupTenant.AutomaticDeploymentRules)
                                {
                                    var isMissing = !currentAdrIds.Contains(backupAdr.Id);
                                    var hasEnabledSeverity = backupAdr.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled);
                                    var hasEnabledClassification = backupAdr.Rules.Any(r => r.FilterType == IntuneADRFilterType.UpdateClassification && r.Enabled);
                                    _log?.LogDebug($"  ADR '{backupAdr.Name}' (Id: {backupAdr.Id}): " +
                                                   $"{(isMissing ? "MISSING from current" : "already present in current")}, " +
                                                   $"Severity filter: {(hasEnabledSeverity ? "enabled" : "not enabled")}, " +
                                                   $"Classification filter: {(hasEnabledClassification ? "enabled" : "not enabled")}.");
                                }

                                if (missingAdrs.Count == 0)
                                {
                                    _log?.LogInformation($"Tenant {tenantLabel}: no missing ADRs — nothing to restore.");
                                    continue;
                                }

                                // Only restore when a missing ADR has an enabled Severity or Classification filter.
                                var hasSeverityEvidence   = missingAdrs.Any(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled));
                                var hasClassificationEvidence = missingAdrs.Any(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.UpdateClassification && r.Enabled));
                                // The gate needs at least one missing ADR with an enabled Severity
                                // or UpdateClassification rule. Once it passes, every missing ADR
                                // is added, including ones with neither filter.
                                if (!hasSeverityEvidence && !hasClassificationEvidence)
                                {
                                    _log?.LogInformation($"Tenant {tenantLabel}: {missingAdrs.Count} ADR(s) are missing but none have an enabled Severity or Classification filter. " +
                                                         "No evidence the bug caused the loss — skipping restore for this tenant.");
                                    continue;
                                }

                                _log?.LogInformation($"Restoring {missingAdrs.Count} missing ADR(s) (of {backupTenant.AutomaticDeploymentRules.Count} total in backup) " +
                                                     $"for tenant {tenantLabel} from backup {candidate.Path}.");
                                // The ADR objects taken from the backup instance are appended at
                                // the end of the current tenant's list.
                                currentTenant.AutomaticDeploymentRules.AddRange(missingAdrs);
                                anyChanges = true;
                                // The counters count only ADRs with the given enabled filter, not
                                // all restored ones. For example, missing ADRs with {Severity},
                                // {Classification} and {Severity, Classification} give
                                // restoredCount 2 and restoredClassificationCount 2.
                                restoredCount += missingAdrs.Count(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled));
                                restoredClassificationCount += missingAdrs.Count(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.UpdateClassification && r.Enabled));
                            }

                            // The first backup that changes any tenant ends the search, so older
                            // candidates later in the list are not consulted.
                            if (anyChanges)
                            {
                                _log?.LogInformation("Intune ADR restore completed successfully.");
                                _intuneAdrRestored = true;
                                // A counter of zero leaves its value unwritten here, and the outer
                                // finally then writes "0" for it.
                                if (restoredCount > 0)
                                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, restoredCount.ToString());
                                if (restoredClassificationCount > 0)
                                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, restoredClassificationCount.ToString());
                                // Returning here still runs the inner finally, which deletes the
                                // temp folder, and then the outer finally, which releases the
                                // guard.
                                return;
                            }

                            _log?.LogInformation($"No tenant ADRs needed restoring from {candidate.Path}. Trying next backup.");
                        }
                        catch (Exception ex)
                        {
                            // A failure while extracting or loading one candidate is logged, and
                            // the loop moves on to the next backup.
                            _log?.LogException($"while processing backup CAB {candidate.Path} for Intune ADR restore", ex);
                        }
                    }
                }
                finally
                {
                    // Cleanup errors are logged rather than thrown, so a leftover temp folder
                    // cannot hide the result of the restore.
                    try
                    {
                        if (Directory.Exists(tempExtractRoot))
                            Directory.Delete(tempExtractRoot, true);
                    }
                    catch (Exception ex)
                    {
                        _log?.LogException($"while cleaning up temp folder {tempExtractRoot}", ex);
                    }
                }

                // Reached when no checked backup changed any tenant; the outer finally then writes
                // "0" for both values.
                _log?.LogWarning("Could not restore Intune ADRs from any available backup.");
            }
            catch (Exception ex)
            {
                _log?.LogException("when attempting to restore Intune ADRs from backup", ex);
            }
            finally
            {
                // Write flags on every exit path once publishing was found enabled, so the restore
                // runs only once and is not used up while Intune publishing is off.
                // Wrapped in its own try so a registry access failure cannot mask the outcome.
                try
                {
                    // Only values that are still absent are written, so counts stored by a
                    // successful restore are never reset to "0".
                    if (publishingEnabled && !_velverenRegistryProvider.IsValueExist(INTUNE_ADR_RESTORE_REGISTRY_KEY))
                        _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    if (publishingEnabled && !_velverenRegistryProvider.IsValueExist(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY))
                        _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                }
                catch (Exception regEx)
                {
                    _log?.LogDebug($"The Intune ADR restore flags could not be written because the registry was not accessible (the caller is most likely not elevated): {regEx.GetType().Name}: {regEx.Message}");
                }
                // Cleared last and outside the registry try, so the guard is released even when
                // the registry writes fail.
                _restoringIntuneAdr = false;
            }
        }

        /// <summary>
        /// Returns a glob pattern that matches backup CAB file names built from the current culture's
        /// date and time format.
        /// </summary>
        public static string GetBadBackupCabPattern()
        {
            // Trace for a culture with "M/d/yyyy" and "h:mm:ss tt": on Windows "/" and ":" become
            // "_", giving "M_d_yyyy h_mm_ss tt". The token replacements then give
            // "Settings*?_*?_???? *?_??_?? **.cab".
            try
            {
                // The raw format always has a date part and a time part joined by one space; see
                // GetCultureDateTimeFormat.
                var rawFormat = GetCultureDateTimeFormat(CultureInfo.CurrentCulture);

                // Replace illegal filename chars
                var formatWithSafeDelimiter = rawFormat;
                // Path.GetInvalidFileNameChars depends on the platform, so the set of delimiters
                // changed to "_" differs between operating systems.
                foreach (var c in Path.GetInvalidFileNameChars())
                    formatWithSafeDelimiter = formatWithSafeDelimiter.Replace(Convert.ToString(c), "_");

                // Strip single quotes
                formatWithSafeDelimiter = formatWithSafeDelimiter.Replace("'", string.Empty);

                // Map .NET format tokens to glob wildcards.
                var globFormat = formatWithSafeDelimiter
                    .Replace("t", "*")
                    .Replace("g", "*")
                    .Replace("y",  "?")
                    .Replace("dd", "??")
                    .Replace("d",  "*?")
                    .Replace("hh", "??")
                    .Replace("h",  "*?")
                    .Replace("HH", "??")
                    .Replace("H",  "*?")
                    .Replace("mm", "??")
                    .Replace("m",  "*?")
                    .Replace("MM", "??")
                    .Replace("M",  "*?")
                    .Replace("ss", "??")
                    .Replace("s",  "*?");

                // Order matters: "t" and "g" go first, and each two-letter token is replaced
                // before its single letter, so "dd" becomes "??" and not "*?*?". Quoted literals
                // such as 'h' were unquoted above, so they are then replaced as tokens too.
                return "Settings" + globFormat + ".cab";
            }
            catch (Exception ex)
            {
                _log?.LogException("while parsing datetime format for backup CAB migration - falling back to default format", ex);
                // Used only when building the pattern throws; it matches the shape traced above
                // except for its trailing "*".
                return "Settings*?_*?_???? *?_??_??*.cab";
            }
        }

        /// <summary>
        /// For the "oc" and "nds" culture families a fixed format is returned; every other culture
        /// combines its short date and long time patterns.
        /// </summary>
        private static string GetCultureDateTimeFormat(CultureInfo culture)
        {
            // The invariant culture has an empty Name, which falls through to the default branch.
            var cultureName = culture.Name ?? "";

            switch (cultureName)
            {
                case "oc":
                case "oc-FR":
                    return "d/MM/yyyy H'h'mm'h'ss";
                case "nds":
                case "nds-DE":
                case "nds-NL":
                    return "d.MM.yyyy 'Klock' H.mm.ss";
                default:
                    return $"{culture.DateTimeFormat.ShortDatePattern} {culture.DateTimeFormat.LongTimePattern}";
            }
        }

        /// <summary>
        /// Reads forward from the current node, which is never tested itself, until it reaches an
        /// element with the given name and attribute value, and returns true positioned on it. It
        /// returns false at the first end element named endElementName, or at end of input.
        /// </summary>
        private static bool MoveToElement(XmlReader reader, string elementName, string attributeName, string attributeValue, string endElementName)
        {
            while (reader.Read())
            {
                // Null names and values are treated as empty strings, so a null attributeValue
                // matches an element that lacks the attribute.
                if (reader.NodeType == XmlNodeType.EndElement) if ((reader.Name ?? string.Empty) == (endElementName ?? string.Empty)) return false;
                if (reader.NodeType == XmlNodeType.Element) if ((reader.Name ?? string.Empty) == (elementName ?? string.Empty)) if ((reader.GetAttribute(attributeName) ?? string.Empty) == (attributeValue ?? string.Empty)) return true;
            }
            return false;
        }

        private static bool MoveToElement(XmlReader reader, string elementName)
        {
            // Unlike the other overload, this one first tests the node the reader is already on.
            // In both checks, self-closing elements are skipped, because they have no content to
            // read into.
            if (reader.NodeType == XmlNodeType.Element) if ((reader.Name ?? string.Empty) == (elementName ?? string.Empty)) if (!reader.IsEmptyElement) return true;
            // No end bound is given, so when no match exists this reads to the end of the document
            // and returns false.
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.Element) if ((reader.Name ?? string.Empty) == (elementName ?? string.Empty)) if (!reader.IsEmptyElement) return true;
            }
            return false;
        }

        /// <summary>
        /// Reads forward to a SearchPattern element with the given productId, stopping with false
        /// at the end element named endElementName or at end of input.
        /// </summary>
        private static bool MoveToSearchPatternElement(XmlReader reader, Guid productId, Guid? configId, string endElementName)
        {
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement)
                    if ((reader.Name ?? string.Empty) == (endElementName ?? string.Empty))
                        return false;

                if (reader.NodeType == XmlNodeType.Element)
                {
                    if ((reader.Name ?? string.Empty) != "SearchPattern") continue;
                    // productId is compared as text against Guid.ToString(), the lowercase
                    // hyphenated form, so an attribute written in another format does not match.
                    if ((reader.GetAttribute("productId") ?? string.Empty) != productId.ToString()) continue;

                    var docConfigAttr = reader.GetAttribute("configId");
                    if (configId.HasValue)
                    {
                        // configId is parsed with Guid.TryParse, so any GUID format matches; an
                        // attribute that is missing or unparsable never matches a set configId.
                        if (Guid.TryParse(docConfigAttr, out var docConfigId) && docConfigId == configId.Value)
                            return true;
                    }
                    else
                    {
                        // With no configId wanted, an empty configId attribute counts as absent,
                        // as a missing one does.
                        if (string.IsNullOrEmpty(docConfigAttr))
                            return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Finds a single SearchPattern node by its productId within the flag's parent container, matching
        /// the configId when the flag has one and requiring its absence otherwise.
        /// </summary>
        private static XmlNode FindSearchPatternNodeByProductId<ProductFlag>(XmlDocument doc, ProductFlag flag) where ProductFlag : IProductFlag
        {
            // Product types without a container map to an empty path, and the method returns null
            // for them.
            var parentPath = GetSearchPatternParentPath(flag);
            if (string.IsNullOrEmpty(parentPath))
                return null;

            // Only match exact (flag.ConfigId == null → ConfigId missing; flag.ConfigId set → ConfigId equals).
            var xpath = flag.ConfigId.HasValue
                ? $"{parentPath}/SearchPattern[@productId='{flag.ObjectId}' and @configId='{flag.ConfigId}']"
                : $"{parentPath}/SearchPattern[@productId='{flag.ObjectId}' and not(@configId)]";
            // XPath compares attribute text exactly against the GUIDs' default string form.
            // not(@configId) rejects an empty configId attribute, unlike
            // MoveToSearchPatternElement, which accepts it.
            return doc.SelectSingleNode(xpath);
        }

        /// <summary>
        /// Finds SearchPattern nodes by vendorId within the flag's parent container; returns every
        /// SearchPattern of the container when the flag has no id.
        /// </summary>
        private static XmlNodeList FindSearchPatternNodesByVendorId<ProductFlag>(XmlDocument doc, ProductFlag flag) where ProductFlag : IProductFlag
        {
            var parentPath = GetSearchPatternParentPath(flag);
            if (string.IsNullOrEmpty(parentPath))
                return null;

            // A null or empty ObjectId selects every SearchPattern in the container instead of
            // none.
            if (!flag.ObjectId.HasValue || flag.ObjectId.Value == Guid.Empty)
                return doc.SelectNodes($"{parentPath}/SearchPattern");

            return doc.SelectNodes($"{parentPath}/SearchPattern[@vendorId='{flag.ObjectId}']");
        }

        /// <summary>
        /// Maps a product flag to the XPath of the SearchPattern container it belongs to,
        /// scoped to the Intune tenant where applicable.
        /// </summary>
        private static string GetSearchPatternParentPath<ProductFlag>(ProductFlag flag) where ProductFlag : IProductFlag
        {
            // WSUS and ConfigMgr paths start with "//" and are not tenant-scoped, so
            // SelectSingleNode returns the first match in document order. The Intune and update
            // paths are scoped by the tenant's Id attribute. The container is one of three element
            // names, chosen by the package source.
            switch (flag.ProductType)
            {
                case ProductType.WsusUpdate:
                case ProductType.WsusCustomUpdate:
                    // The WSUS types have no WinGet container: the VELVEREN source maps to
                    // SearchPatterns, and any other source maps to CustomSearchPatterns.
                    return "//" + (flag.PackageSource == PackageSource.VELVEREN ? "SearchPatterns" : "CustomSearchPatterns");

                case ProductType.ConfigMgrApp:
                case ProductType.ConfigMgrCustomApp:
                case ProductType.ConfigMgrWinGetApp:
                    return "//" + VelverenCustomWinGetElement(flag.PackageSource, "Packages", "CustomPackages", "WinGetPackages");

                case ProductType.IntuneApp:
                case ProductType.IntuneCustomApp:
                case ProductType.IntuneWinGetApp:
                    // The tenant filter compares the Tenant element's Id attribute with TenantId's
                    // string form, so only the container under that tenant is searched.
                    return $"//Tenant[@Id='{flag.TenantId}']/{VelverenCustomWinGetElement(flag.PackageSource, "Applications", "CustomApplications", "WinGetApplications")}";

                case ProductType.IntuneUpdate:
                case ProductType.IntuneCustomUpdate:
                case ProductType.IntuneWinGetUpdate:
                    return $"//Tenant[@Id='{flag.TenantId}']/{VelverenCustomWinGetElement(flag.PackageSource, "Updates", "CustomUpdates", "WinGetUpdates")}";

                default:
                    // Every product type not listed above falls here, and both Find methods then
                    // return null.
                    return string.Empty;
            }
        }

        /// <summary>
        /// SelectSingleNode with a bare name looks only at parentNode's direct children. An
        /// existing child gets its text replaced; otherwise a new element is created without a
        /// namespace and appended as the last child.
        /// </summary>
        private static void UpdateFlagElement(XmlDocument doc, XmlNode parentNode, string elementName, string value)
        {
            var element = (XmlElement)parentNode.SelectSingleNode(elementName);
            if (element != null)
            {
                element.InnerText = value;
                return;
            }

            element = doc.CreateElement(elementName);
            element.InnerText = value;
            parentNode.AppendChild(element);
        }
    }
}
