/*
 * Recovers Intune automatic deployment rules lost from the current settings by reading older
 * backup CAB archives, and also holds a culture-based wildcard builder for backup CAB names plus
 * XML lookup helpers. The restore reads the "Backup" folder beside SettingsPath, keeps CABs whose
 * sortable timestamp falls on an earlier day than the cutoff, and extracts up to five into one
 * temporary folder, one at a time. Each extracted file is loaded as a separate CoreSettings, and
 * ADRs it holds but the current tenants lack (matched by Id) are appended to the current tenants.
 * Two registry values record the outcome so later calls skip the work, and _restoringIntuneAdr
 * blocks re-entry during a run. The XmlReader helpers scan forward to a matching element or a
 * closing boundary, while the XPath helpers choose a parent path from a flag's product type and
 * package source.
 */
using RallaTix.Common;
using AlroRex.Crypto;
using AlroRex.Providers;
using AlroRex.Intune;
using TallaLin.Implementations;
using static PelbeFen.Enums;
using CylaTra;
using TordeNia;
using TordeNia.Extensions;
using TordeNia.Interfaces;
using TordeNia.Schedule;
using EvtaLors;
using VelverenAdditionalLogging.GeneralLoggers;
using velveren;
using velveren.Diagnostics;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;
using System.Data.Common;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.Serialization;
using System.Xml;
using TordeNia.Intune;
using TordeNia.Intune.RespositoryApi.Common;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Attempts to restore Intune ADRs (IntuneDynamicAssignmentRules) that were inadvertently removed
        /// by an earlier save that erased ADRs.
        /// Scans backup CAB files for an older settings file and merges back any missing ADRs.
        /// Each ADR is restored in full — all of its filters are copied back, not just those whose
        /// row is missing — because the constituent rows of a restored ADR fit together
        /// (e.g. both severity rows are needed for the either/or Severity semantic).
        /// </summary>
        private void RestoreIntuneAdr()
        {
            // A call made while a restore is already running returns here, before the try, so it
            // neither resets the guard nor writes any registry flag.
            if (_restoringIntuneAdr)
                return;

            // Declared outside the try so the finally can read it. It stays false on every exit
            // before the tenant check, so the finally writes no flags then and a later call can
            // still try.
            var publishingEnabled = false;
            try
            {
                _restoringIntuneAdr = true;
                // With no tenants, or none publishing, the method returns here and, because
                // publishingEnabled is false, no flag is written.
                publishingEnabled = IntuneTenants.Any(t => t.EnableUpdatesPublishing);
                if (!publishingEnabled)
                    return; // Intune isn't on — don't burn the one-shot restore chance on it.

                // Both values must exist to skip. If only one is present, for example because a
                // registry write failed, the whole restore runs again.
                if (_velverenRegistryProvider.IsValueExist(INTUNE_ADR_RESTORE_REGISTRY_KEY)
                    && _velverenRegistryProvider.IsValueExist(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY))
                {
                    _log?.LogDebug("Intune ADR restore was already performed previously. Skipping.");
                    return;
                }
                _log?.LogInformation("Attempting to restore Intune ADRs from a backup settings file.");

                // The backup folder is the "Backup" subfolder of the directory that holds
                // SettingsPath.
                var fileInfo = new FileInfo(SettingsPath);
                var baseDir = fileInfo.DirectoryName;
                var backupDir = Path.Combine(baseDir!, "Backup");

                if (!Directory.Exists(backupDir))
                {
                    _log?.LogWarning($"Backup directory not found at {backupDir}. Cannot restore Intune ADRs.");
                    // Writing "0" to both values records an attempt that restored nothing, so
                    // later calls skip at the check above.
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                    return;
                }

                // Collect all CAB backup files and parse creation timestamps, keeping only those before the cutoff date.
                var candidates = new List<SettingsFile>();
                // Backup names are expected as "Settings" followed by a sortable "s" timestamp
                // (yyyy-MM-ddTHH:mm:ss) whose colons were written as underscores.
                var cabFiles = new DirectoryInfo(backupDir).GetFiles("Settings*.cab");
                foreach (var cabFile in cabFiles)
                {
                    try
                    {
                        var nameWithoutExt = Path.GetFileNameWithoutExtension(cabFile.Name);
                        // A name that is only "Settings" (8 characters, as in Settings.cab) has no
                        // timestamp and is skipped without logging.
                        if (nameWithoutExt.Length <= "Settings".Length) continue;
                        // Restore underscores back to colons (reverse of BackupFile)
                        var timestampPart = nameWithoutExt.Substring("Settings".Length);
                        // Every underscore becomes a colon, so the exact "s" parse below accepts
                        // only the sortable layout. Culture-formatted names and names with any
                        // extra text fail the parse and are logged and skipped.
                        timestampPart = timestampPart.Replace('_', ':');
                        // The cutoff test that follows keeps only backups from a calendar day
                        // strictly earlier than the cutoff day. A backup from the cutoff day
                        // itself, at any time, is left out, and the time of day never matters.
                        if (DateTime.TryParseExact(timestampPart, "s", System.Globalization.CultureInfo.InvariantCulture, DateTimeStyles.None, out var timestamp))
                        {
                            // Compare dates (and not the exact instants) to avoid excluding backups written
                            // later in the same day.
                            if (timestamp.Date < INTUNE_ADR_RESTORE_BACKUP_CUTOFF_DATE.Date)
                                candidates.Add(new SettingsFile(cabFile.FullName, timestamp));
                        }
                        else
                            _log?.LogInformation($"Could not parse datetime from backup filename: {cabFile.Name}. Skipping.");
                    }
                    catch (Exception ex)
                    {
                        // A failure on one file is logged at information level and only that file
                        // is skipped. The scan of the other files continues.
                        _log?.LogInformation($"Ignoring {cabFile.FullName} while attempting Intune ADR restore. {ex.Message}");
                    }
                }

                // When no backup qualifies, both flags are set to "0" and the method ends. A
                // qualifying backup that appears later is never considered.
                if (candidates.Count == 0)
                {
                    _log?.LogWarning("No suitable backup CAB files found before the install date. Cannot restore Intune ADRs.");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                    return;
                }

                // Sort the candidates; take up to 5 of them for the restore attempt.
                candidates.Sort();
                // The order comes from SettingsFile's own comparison, so that comparison decides
                // which five are checked. With fewer than five candidates, all of them are
                // checked.
                var candidatesToCheck = candidates.Take(5).ToList();

                _log?.LogInformation($"Found {candidates.Count} backup CAB file(s) before the install date. Will check up to {candidatesToCheck.Count}.");

                // Extract each CAB to a unique temp folder and delete it during cleanup.
                var tempBase = Path.Combine(Path.GetTempPath(), $"VelverenAdrRestore_{Guid.NewGuid():N}");
                // One temporary path is reused for every candidate. The inner finally removes it
                // whether the loop succeeds, continues or throws.
                try
                {
                    foreach (var settingsFile in candidatesToCheck)
                    {
                        try
                        {
                            _log?.LogInformation($"Checking backup {settingsFile.Path} for Intune ADRs.");

                            // The previous candidate's extraction is deleted first, so a settings
                            // file left from an earlier CAB cannot be read as this CAB's contents.
                            if (Directory.Exists(tempBase)) Directory.Delete(tempBase, true);
                            FileSystem.UncompressCabinetFile(settingsFile.Path, tempBase);

                            // The settings file must sit at the root of the extracted folder under
                            // DefaultSettingsFilename.
                            var backupPath = Path.Combine(tempBase, DefaultSettingsFilename);
                            if (!File.Exists(backupPath))
                            {
                                _log?.LogInformation($"Settings.xml not found in {settingsFile.Path}. Skipping.");
                                continue;
                            }

                            // The backup is loaded with the current crypto provider as its own
                            // CoreSettings object. It is only read, and ADR objects taken from it
                            // are added to the current tenants.
                            var backupSettings = new CoreSettings(backupPath, _cryptoProvider, false);

                            // A backup with no ADR in any tenant cannot help, so the next
                            // candidate is tried.
                            var hasAnyAdrs = backupSettings.IntuneTenants.Any(t => t.AutomaticDeploymentRules.Count > 0);

                            if (!hasAnyAdrs)
                            {
                                _log?.LogInformation($"No Intune ADRs found in backup {settingsFile.Path}. Trying next backup.");
                                continue;
                            }

                            // Per tenant, find ADRs (matched by Id) present in the backup but absent from current
                            // settings, and restore each one in full — all of its filters, not just those whose
                            // Id is missing, so a restored ADR's rows always fit together
                            // (e.g. both severity rows are present, which the either/or
                            // Severity semantic requires).
                            var tenantRestored = false;
                            // These count restored ADRs with an enabled Severity rule and with an
                            // enabled Classification rule. Missing ADRs A (Severity), B (Severity
                            // and Classification) and C (neither) give restoredCount 2 and
                            // restoredClsfCount 1.
                            var restoredCount = 0;
                            var restoredClsfCount = 0;
                            foreach (var currentTenant in IntuneTenants)
                            {
                                var tenantLabel = $"'{currentTenant.AuthenticationSettings.FriendlyName}' (Id: {currentTenant.Id})";
                                // Tenants are matched by Id. Tenants that exist only in the backup
                                // are ignored, so ADRs are added only to tenants already in the
                                // current settings.
                                var backupTenant = backupSettings.IntuneTenants.FirstOrDefault(t => t.Id == currentTenant.Id);
                                if (backupTenant == null)
                                {
                                    _log?.LogDebug($"Tenant {tenantLabel} not found in backup {settingsFile.Path}. Skipping.");
                                    continue;
                                }

                                _log?.LogDebug($"Tenant {tenantLabel}: current settings has {currentTenant.AutomaticDeploymentRules.Count} ADR(s), " +
                                               $"backup has {backupTenant.AutomaticDeploymentRules.Count} ADR(s).");

                                // Matching is by Id alone, so an ADR already present in current
                                // settings is left untouched even if the backup copy has different
                                // rules.
                                var currentAdrIds = new HashSet<Guid>(currentTenant.AutomaticDeploymentRules.Select(a => a.Id));
                                var missingAdrs = backupTenant.AutomaticDeploymentRules.Where(a => !currentAdrIds.Contains(a.Id)).ToList();
                                _log?.LogDebug($"Tenant {tenantLabel}: {missingAdrs.Count} ADR(s) in backup are absent from current settings.");
                                // This loop only writes diagnostics for every backup ADR and
                                // changes nothing.
                                foreach (var backupAdr in backupTenant.AutomaticDeploymentRules)
                                {
                                    bool isMissing = !currentAdrIds.Contains(backupAdr.Id);
                                    bool hasSeverity = backupAdr.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled);
                                    bool hasClassification = backupAdr.Rules.Any(r => r.FilterType == IntuneADRFilterType.SoftwareUpdateClassification && r.Enabled);
                                    _log?.LogDebug($"  ADR '{backupAdr.Name}' (Id: {backupAdr.Id}): " +
                                                   $"{(isMissing ? "MISSING from current" : "already present in current")}, " +
                                                   $"Severity filter: {(hasSeverity ? "enabled" : "not enabled")}, " +
                                                   $"Classification filter: {(hasClassification ? "enabled" : "not enabled")}.");
                                }

                                // A tenant with nothing missing is skipped, but other tenants in
                                // the same backup are still processed.
                                if (missingAdrs.Count == 0)
                                {
                                    _log?.LogInformation($"Tenant {tenantLabel}: no missing ADRs — nothing to restore.");
                                    continue;
                                }

                                // An ADR that never had an enabled Severity or Classification filter is
                                // unlikely to have been lost by the faulty save, so leave it out of the restore.
                                var missingNeedingClassification = missingAdrs.Any(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.SoftwareUpdateClassification && r.Enabled));
                                var missingNeedingSeverity = missingAdrs.Any(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled));
                                // The gate is per tenant: if any missing ADR has an enabled
                                // Severity or Classification rule, all missing ADRs are added,
                                // including ones like C in the example above that have neither.
                                if (!missingNeedingClassification && !missingNeedingSeverity)
                                {
                                    _log?.LogInformation($"Tenant {tenantLabel}: {missingAdrs.Count} ADR(s) are missing but none have an enabled Severity or Classification filter. " +
                                                         "No evidence the bug caused the loss — skipping restore for this tenant.");
                                    continue;
                                }

                                _log?.LogInformation($"Restoring {missingAdrs.Count} missing ADR(s) (of {backupTenant.AutomaticDeploymentRules.Count} total in backup) " +
                                                     $"for tenant {tenantLabel} from backup {settingsFile.Path}.");
                                // Whole ADR objects, with every rule they carry, are appended
                                // after the tenant's existing ADRs.
                                currentTenant.AutomaticDeploymentRules.AddRange(missingAdrs);
                                tenantRestored = true;
                                restoredCount += missingAdrs.Count(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.Severity && r.Enabled));
                                restoredClsfCount += missingAdrs.Count(a => a.Rules.Any(r => r.FilterType == IntuneADRFilterType.SoftwareUpdateClassification && r.Enabled));
                            }

                            // Success ends the search at the first backup that restored anything.
                            // Later candidates, even ones holding other missing ADRs, are not
                            // read.
                            if (tenantRestored)
                            {
                                _log?.LogInformation("Intune ADR restore completed successfully.");
                                _intuneAdrRestored = true;
                                // A count is written only when it is positive, and the finally
                                // fills the other value with "0". Counts of 2 and 0 leave the
                                // Severity value at "2" and the Classification value at "0".
                                if (restoredCount > 0)
                                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, restoredCount.ToString());
                                if (restoredClsfCount > 0)
                                    _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, restoredClsfCount.ToString());
                                // This return runs the inner finally (temp cleanup) and then the
                                // outer finally (flag writing and guard reset).
                                return; // one-shot restore: successful so don't try other backups
                            }
                            else
                            {
                                _log?.LogInformation($"No tenant ADRs needed restoring from {settingsFile.Path}. Trying next backup.");
                            }
                        }
                        catch (Exception ex)
                        {
                            // A corrupt CAB or an unreadable settings file is logged here, and the
                            // loop moves on to the next candidate.
                            _log?.LogException($"while processing backup CAB {settingsFile.Path} for Intune ADR restore", ex);
                        }
                    }
                }
                finally
                {
                    // Cleanup errors are logged rather than thrown, so they cannot replace the
                    // outcome of the restore or skip the outer finally.
                    try { if (Directory.Exists(tempBase)) Directory.Delete(tempBase, true); }
                    catch (Exception ex) { _log?.LogException($"while cleaning up temp folder {tempBase}", ex); }
                }

                // This is reached only when no checked candidate restored anything. The finally
                // then sets both flags to "0".
                _log?.LogWarning("Could not restore Intune ADRs from any available backup.");
            }
            catch (Exception ex)
            {
                // Any exception that escapes is logged and swallowed, so callers never see a
                // failed restore. The finally still marks the attempt as done.
                _log?.LogException("when attempting to restore Intune ADRs from backup", ex);
            }
            finally
            {
                // Always record the restore attempt so the backups are considered only once
                // and ADRs removed later are not restored again.
                try
                {
                    // A flag is written only when it is absent, so counts written on success are
                    // kept. Every other exit after publishing was found enabled, including
                    // exceptions, still leaves both flags set, which blocks any later run.
                    if (publishingEnabled && !_velverenRegistryProvider.IsValueExist(INTUNE_ADR_RESTORE_REGISTRY_KEY))
                        _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_RESTORE_REGISTRY_KEY, "0");
                    if (publishingEnabled && !_velverenRegistryProvider.IsValueExist(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY))
                        _velverenRegistryProvider.SetRegistryValue(INTUNE_ADR_CLASSIFICATION_RESTORE_REGISTRY_KEY, "0");
                }
                catch (Exception regEx)
                {
                    // If writing fails, the flags stay absent and a later call repeats the whole
                    // restore, because the skip check needs both values.
                    _log?.LogDebug($"The Intune ADR restore flags could not be written because the registry was not accessible (the caller is most likely not elevated): {regEx.GetType().Name}: {regEx.Message}");
                }
                // The guard is reset last, on every exit that entered the try.
                _restoringIntuneAdr = false;
            }
        }

        /// <summary>
        /// Builds a directory-search wildcard for backup CABs named with the current culture's date
        /// and time. Worked for a "M/d/yyyy h:mm:ss tt" culture on Windows: invalid characters
        /// first give "M_d_yyyy h_mm_ss tt". The replacements then give "*?_*?_???? *?_??_?? **",
        /// and the method returns "Settings*?_*?_???? *?_??_?? **.cab".
        /// </summary>
        public static string GetBadBackupCabPattern()
        {
            try
            {
                string culturePattern = GetCultureDateTimeFormat(CultureInfo.CurrentCulture);
                var invalidFileChars = Path.GetInvalidFileNameChars();
                // Path separators and, on Windows, colons are not allowed in file names, so each
                // such character becomes "_" to match how such names would have been written.
                foreach (var invalidChar in invalidFileChars)
                {
                    culturePattern = culturePattern.Replace(Convert.ToString(invalidChar), "_");
                }

                // Quote characters only mark literal text in format strings and never appear in a
                // file name.
                culturePattern = culturePattern.Replace("'", string.Empty);
                
                // Designators such as AM/PM and era vary in length or may be empty, so each letter
                // becomes "*", which matches zero or more characters.
                culturePattern = culturePattern.Replace("t", "*");
                culturePattern = culturePattern.Replace("g", "*");
                culturePattern = culturePattern.Replace("y", "?");

                // Two-letter specifiers are replaced before single letters; otherwise "dd" would
                // become "*?*?". The inserted "*" and "?" contain no letters, so later
                // replacements leave them alone.
                culturePattern = culturePattern.Replace("dd", "??");
                // A single-letter specifier can format to one or two digits, and "*?" matches one
                // or more characters.
                culturePattern = culturePattern.Replace("d", "*?");

                culturePattern = culturePattern.Replace("hh", "??");
                culturePattern = culturePattern.Replace("h", "*?");

                culturePattern = culturePattern.Replace("HH", "??");
                culturePattern = culturePattern.Replace("H", "*?");

                culturePattern = culturePattern.Replace("mm", "??");
                culturePattern = culturePattern.Replace("m", "*?");

                culturePattern = culturePattern.Replace("MM", "??");
                culturePattern = culturePattern.Replace("M", "*?");

                culturePattern = culturePattern.Replace("ss", "??");
                culturePattern = culturePattern.Replace("s", "*?");

                // The result has the same "Settings<timestamp>.cab" shape that the restore's
                // "Settings*.cab" scan sees, but with a culture layout that the exact "s" parse
                // would reject.
                return "Settings" + culturePattern + ".cab";
            }
            catch (Exception ex)
            {
                // The fallback has the shape produced for an "M/d/yyyy h:mm:ss" culture, with a
                // single trailing "*" for any designator.
                _log?.LogException("while parsing datetime format for backup CAB migration - falling back to default format", ex);
                return "Settings*?_*?_???? *?_??_??*.cab";
            }
        }

        private static string GetCultureDateTimeFormat(CultureInfo culture)
        {
            // "oc" and "nds" cultures use fixed patterns. Every other culture, including the
            // invariant one with an empty name, uses its short date and long time patterns joined
            // by one space.
            string cultureName = culture.Name ?? "";
            
            return cultureName switch
            {
                "oc" or "oc-FR" =>
                    "d/MM/yyyy H'h'mm'h'ss",
                _ when cultureName == "nds"|| cultureName == "nds-DE" || cultureName == "nds-NL" =>
                    "d.MM.yyyy 'Klock' H.mm.ss",
                _ =>
                    culture.DateTimeFormat.ShortDatePattern + " " + culture.DateTimeFormat.LongTimePattern
            };
        }
        
        /// <summary>
        /// Move the xml reader to the element. Search for element with specified attr name/value. Returns
        /// false if the end element with name 'endElementName' is reached
        /// before the element is found.
        /// </summary>
        private static bool MoveToElement(XmlReader reader, string elementName, string attributeName, string attributeValue, string endElementName)
        {
            // Reads forward and returns false when an end tag named endElementName is reached, at
            // any depth, or at the end of input. It returns true with the reader on the matching
            // start tag. A missing attribute compares as "", so an empty or null attributeValue
            // matches elements that lack the attribute.
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement)
                {
                    if ((reader.Name ?? "") == (endElementName ?? ""))
                    {
                        return false;
                    }
                }
                if (reader.NodeType == XmlNodeType.Element)
                {
                    if ((reader.Name ?? "") == (elementName ?? ""))
                    {
                        if ((reader.GetAttribute(attributeName) ?? "") == (attributeValue ?? ""))
                        {
                            return true;
                        }
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// Moves to element by name, only reads non-empty elements, starting at the provided node. 
        /// </summary>
        private static bool MoveToElement(XmlReader reader, string elementName)
        {
            // The current node is checked first so that a reader already on the target is not
            // moved past it. Self-closing elements are passed over because they have no content.
            // There is no closing boundary, so the search can run to the end of the document.
            if (reader.NodeType == XmlNodeType.Element && (reader.Name ?? "") == (elementName ?? "") && !reader.IsEmptyElement)
                return true;
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.Element)
                {
                    if ((reader.Name ?? "") == (elementName ?? "") && !reader.IsEmptyElement)
                    {
                        return true;
                    }
                }
            }
            return false;
        }

        /// <summary>
        /// productId is compared as a string against Guid.ToString(), the lowercase hyphenated
        /// form, so braced or uppercase attribute text does not match. With a configId given, the
        /// attribute must parse to the same Guid. With none, the element's configId must be absent
        /// or empty.
        /// </summary>
        private static bool MoveToSearchPatternElement(XmlReader reader, Guid productId, Guid? configId, string endElementName)
        {
            while (reader.Read())
            {
                if (reader.NodeType == XmlNodeType.EndElement)
                {
                    if ((reader.Name ?? "") == (endElementName ?? ""))
                    {
                        return false;
                    }
                }
                
                if (reader.NodeType == XmlNodeType.Element)
                {
                    if ((reader.Name ?? "") == "SearchPattern")
                    {
                        if ((reader.GetAttribute("productId") ?? "") == productId.ToString())
                        {
                            string nodeConfigString = reader.GetAttribute("configId");
                            if (configId != null)
                            {
                                if (Guid.TryParse(nodeConfigString, out Guid nodeConfigId))
                                {
                                    if (nodeConfigId == configId)
                                    {
                                        return true;
                                    }
                                }
                            }
                            else
                            {
                                if (string.IsNullOrEmpty(nodeConfigString))
                                {
                                    return true;
                                }
                            }
                        }
                    }
                }
            }
            return false;
        }
        
        /// <summary>
        /// Returns the first matching SearchPattern, or null for a product type with no parent
        /// path. Unlike the reader helper, the no-config case needs configId to be absent; an empty
        /// configId attribute does not match.
        /// </summary>
        private static XmlNode FindSearchPatternNodeByProductId<ProductFlag>(XmlDocument doc, ProductFlag flag)
            where ProductFlag : IProductFlag
        {
            string searchPatternPath = GetSearchPatternParentPath(flag);
            if (string.IsNullOrEmpty(searchPatternPath))
                return null;
            
            string xpath = flag.ConfigId.HasValue
                ? $"{searchPatternPath}/SearchPattern[@productId='{flag.ObjectId}' and @configId='{flag.ConfigId}']"
                : $"{searchPatternPath}/SearchPattern[@productId='{flag.ObjectId}' and not(@configId)]";
            
            return doc.SelectSingleNode(xpath);
        }

        /// <summary>
        /// A missing or empty ObjectId returns every SearchPattern under the parent. Otherwise only
        /// those whose vendorId matches are returned, and null is returned for an unsupported
        /// product type.
        /// </summary>
        private static XmlNodeList FindSearchPatternNodesByVendorId<ProductFlag>(XmlDocument doc, ProductFlag flag)
            where ProductFlag : IProductFlag
        {
            string searchPatternPath = GetSearchPatternParentPath(flag);
            if (string.IsNullOrEmpty(searchPatternPath))
                return null;

            if (!flag.ObjectId.HasValue || flag.ObjectId.Value == Guid.Empty)
            {
                return doc.SelectNodes($"{searchPatternPath}/SearchPattern");
            }
            
            string xpath = $"{searchPatternPath}/SearchPattern[@vendorId='{flag.ObjectId}']";
            
            return doc.SelectNodes(xpath);
        }

        /// <summary>
        /// Paths start with "//", so the parent is found anywhere in the document. Application and
        /// update paths are scoped to the Tenant whose Id equals flag.TenantId.
        /// </summary>
        private static string GetSearchPatternParentPath<ProductFlag>(ProductFlag flag) where ProductFlag : IProductFlag
        {
            switch (flag.ProductType)
            {
                case ProductType.BCApp:
                case ProductType.BCUpdate:
                    // Public sources map to SearchPatterns and every other source maps to
                    // CustomSearchPatterns.
                    return $"//{(flag.PackageSource == PackageSource.Public ? "SearchPatterns" : "CustomSearchPatterns")}";
                
                case ProductType.WingetApp:
                case ProductType.WingetUpdate:
                case ProductType.Psadt:
                    return $"//{VelverenCustomWinGetElement(flag.PackageSource, "Packages", "CustomPackages", "WinGetPackages")}";
                
                case ProductType.IntuneApp:
                case ProductType.ConfigMgrApp:
                case ProductType.WinGetAppApplications:
                    return $@"//Tenant[@Id='{flag.TenantId}']/{VelverenCustomWinGetElement(flag.PackageSource, "Applications", "CustomApplications", "WinGetApplications")}";

                case ProductType.IntuneUpdate:
                case ProductType.ConfigMgrUpdate:
                case ProductType.WinGetAppUpdates:
                    return $@"//Tenant[@Id='{flag.TenantId}']/{VelverenCustomWinGetElement(flag.PackageSource, "Updates", "CustomUpdates", "WinGetUpdates")}";
                
                // An empty path tells both finders to return null instead of running a query.
                default:
                    return string.Empty;
            }
        }

        /// <summary>
        /// Sets the text of parentNode's first child named elementName, replacing any content it
        /// had, or creates that element and appends it as the last child. parentNode must belong to
        /// doc, because the XML DOM rejects appending a node created by another document.
        /// </summary>
        private static void UpdateFlagElement(XmlDocument doc, XmlNode parentNode, string elementName, string value)
        {
            var element = (XmlElement)parentNode.SelectSingleNode(elementName);
            if (element != null)
            {
                element.InnerText = value;
            }
            else
            {
                element = doc.CreateElement(elementName);
                element.InnerText = value;
                parentNode.AppendChild(element);
            }
        }
    }
}
