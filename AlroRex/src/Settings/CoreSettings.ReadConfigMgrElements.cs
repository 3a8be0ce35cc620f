/*
 * Turns XML configuration elements into CoreSettings property values, with one small setter per
 * element and helpers that fill filter rules and per-vendor right-click option dictionaries. Each
 * Set method parses the element's text or attributes, writes the property, and logs any exception
 * through _log instead of throwing, so a bad value leaves the earlier value in place.
 * SetDefaultOptions sends each target child to ReadDefaultOptions. ReadDefaultOptions needs an
 * AllVendors child before it reads any other vendor. SetIntuneADRFilterRule has no try block, so
 * its parse and lookup errors reach its caller.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        #region Global properties
        /// <summary>
        /// Marks the rule enabled and then turns on the predefined values named in ruleList, or
        /// appends new values for Title. FilterType decides how each string is read. Parse errors
        /// and lookups that match no value throw, because First has no default and nothing here
        /// catches.
        /// </summary>
        private void SetIntuneADRFilterRule(IntuneDynamicAssignmentFilter rule, List<string> ruleList)
        {
            // set rule to enabled
            rule.Enabled = true;
            switch (rule.FilterType)
            {
                // bool filters
                case IntuneADRFilterType.HasCVE:
                    // Each string enables the value equal to its parsed bool and disables the
                    // other value, so when the list holds both "true" and "false" the last string
                    // decides. bool.Parse accepts only true or false, ignoring case and
                    // surrounding whitespace.
                    foreach (var ruleString in ruleList)
                    {
                        rule.Values.First(r => r.Value.Equals(bool.Parse(ruleString))).Enabled = true;
                        rule.Values.First(r => !r.Value.Equals(bool.Parse(ruleString))).Enabled = false;
                    }

                    break;

                // enum filter values: security rating
                case IntuneADRFilterType.Severity:
                    // Names are parsed as WsusSecurityRating members, and the matching values are
                    // only switched on. Values not listed keep whatever Enabled state they already
                    // had.
                    foreach (var ruleString in ruleList)
                        rule.Values.First(r => r.Value.Equals(Enum.Parse(typeof(WsusSecurityRating), ruleString))).Enabled = true;

                    break;

                // enum filter values: category
                case IntuneADRFilterType.UpdateClassification:
                    {
                        // Works like the Severity case but parses WsusPackageUpdateClassification
                        // names. An unknown name makes Enum.Parse throw ArgumentException.
                        foreach (var ruleString in ruleList)
                            rule.Values.First(r => r.Value.Equals(Enum.Parse(typeof(WsusPackageUpdateClassification), ruleString))).Enabled = true;

                        break;
                    }

                // string filter values: english number
                case IntuneADRFilterType.Title:

                    // Title has no predefined values, so every string becomes a new enabled entry.
                    // Duplicate strings, or repeated calls with the same list, add duplicate
                    // entries.
                    foreach (var ruleString in ruleList)
                    {
                        // create a new fake value entry and set the value to the string from the config
                        IntuneADRFilterValue ruleValue = new IntuneADRFilterValue()
                        {
                            Enabled = true,
                            Value = ruleString
                        };

                        // add it to the list of fake tags in the rule
                        rule.Values.Add(ruleValue);
                    }

                    break;

                // Other filter types are left with only the Enabled flag set above.
                default:
                    break;
            }
        }

        private void SetAllowAppTaskSequence(XElement currentElement)
        {
            try
            {
                // Any text other than true or false, for example "yes", throws FormatException.
                // The exception is logged and the property keeps its previous value.
                this.AllowAppTaskSequence = bool.Parse(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting AllowAppTaskSequence: {e.Message}");
            }
        }

        private void SetMoveApplications(XElement currentElement)
        {
            try
            {
                // The flag is set before the attribute is read. If ConsoleFolderPath is missing,
                // the null attribute throws after MoveApplications is already true, and
                // ConsoleFolderPath keeps its old value.
                this.MoveApplications = true;
                this.ConsoleFolderPath = currentElement.Attribute("ConsoleFolderPath").Value;
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting MoveApplications: {e.Message}");
            }
        }

        private void SetAllowDPFromSiteDefaultBoundary(XElement currentElement)
        {
            try
            {
                // Same parse-or-log pattern as SetAllowAppTaskSequence.
                this.AllowDPFromSiteDefaultBoundary = bool.Parse(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting AllowDPFromSiteDefaultBoundary: {e.Message}");
            }
        }

        private void SetRemoveAdminCategoriesFromRetainedApps(XElement currentElement)
        {
            try
            {
                // Same parse-or-log pattern. A failed parse leaves the current value.
                this.RemoveAdminCategoriesFromRetainedApps = bool.Parse(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting RemoveAdminCategoriesFromRetainedApps: {e.Message}");
            }
        }

        private void SetRemoveAppVersion(XElement currentElement)
        {
            try
            {
                // Same parse-or-log pattern. A failed parse leaves the current value.
                this.RemoveAppVersion = bool.Parse(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting RemoveAppVersion: {e.Message}");
            }
        }

        private void SetDefaultOptions(XElement currentElement)
        {
            try
            {
                // The try wraps the whole loop. A child without a target attribute, or an empty
                // IntuneTenants list, therefore stops processing of every later child.
                foreach (var subElement in currentElement.Elements())
                {
                    var currentTarget = subElement.Attribute("target").Value;

                    // Matching is case-sensitive. Targets not listed here are skipped without a
                    // log entry.
                    switch (currentTarget)
                    {
                        case "WSUS":
                            // The dictionary is taken from the property, filled in place by
                            // ReadDefaultOptions, and assigned back through the setter.
                            var wsusOpts = this.DefaultRightClickOptionsForWsus;
                            this.ReadDefaultOptions(subElement, wsusOpts);
                            this.DefaultRightClickOptionsForWsus = wsusOpts;
                            break;
                        case "SCCM":
                            var sccmOpts = this.DefaultRightClickOptionsForSccm;
                            this.ReadDefaultOptions(subElement, sccmOpts);
                            this.DefaultRightClickOptionsForSccm = sccmOpts;
                            break;
                        case "CustomSCCM":
                            var customSccmOpts = this.DefaultRightClickOptionsForCustomSccm;
                            this.ReadDefaultOptions(subElement, customSccmOpts);
                            this.DefaultRightClickOptionsForCustomSccm = customSccmOpts;
                            break;
                        case "WinGetSCCM":
                            var wingetSccmOpts = this.DefaultRightClickOptionsForWinGetSccm;
                            this.ReadDefaultOptions(subElement, wingetSccmOpts);
                            this.DefaultRightClickOptionsForWinGetSccm = wingetSccmOpts;
                            break;
                        case "Intune":
                            // Intune options are written only to the first tenant in
                            // IntuneTenants. Any other tenants are not touched.
                            var intuneOpts = IntuneTenants[0].DefaultRightClickOptionsForIntuneApps;
                            this.ReadDefaultOptions(subElement, intuneOpts);
                            IntuneTenants[0].DefaultRightClickOptionsForIntuneApps = intuneOpts;

                            break;
                    }
                }
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting DefaultOptions: {e.Message}");
            }
        }

        private void SetRepublishedUpdatesAppendDatetime(XElement currentElement)
        {
            try
            {
                // Same parse-or-log pattern. A failed parse leaves the current value.
                this.RepublishedUpdatesAppendDatetime = bool.Parse(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting RepublishedUpdatesAppendDatetime: {e.Message}");
            }
        }

        private void SetWsusPublishingConcurrency(XElement currentElement)
        {
            try
            {
                // TryParse is used, so the catch block here only sees unexpected errors. For
                // example, "4" sets 4, while "0", "-2" or "abc" change nothing.
                if (int.TryParse(currentElement.Value, out var concurrency) && concurrency > 0)
                {
                    this.WsusPublishingConcurrency = concurrency;
                }
                // If parsing fails or concurrency is 0 or negative, WsusPublishingConcurrency remains unchanged
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting WsusPublishingConcurrency: {e.Message}");
            }
        }

        private void SetAutomaticCleanup(XElement currentElement )
        {
            try
            {
                // The enable flag is stored before the attributes are read. If VelverenOnly is
                // missing while cleanup is enabled, the flag stays set but
                // deleteUnneededUpdateFiles is not read.
                EnableAutomaticCleanup = bool.Parse(currentElement.Value);
                if (!this.EnableAutomaticCleanup)
                {
                    // VelverenOnly is not read when cleanup is disabled, so it may be absent in
                    // that case.
                    this.DeleteOnlyVELVERENUpdates = false;
                }
                else
                {
                    this.DeleteOnlyVELVERENUpdates = bool.Parse(currentElement.Attribute("VelverenOnly").Value);
                }
                // This attribute is optional. When it is absent, DeleteUnneededUpdateFiles keeps
                // its current value.
                if (currentElement.Attribute("deleteUnneededUpdateFiles") != null)
                {
                    this.DeleteUnneededUpdateFiles =
                        bool.Parse(currentElement.Attribute("deleteUnneededUpdateFiles").Value);
                }
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting EnableAutomaticCleanup: {e.Message}");
            }
        }

        private void SetScriptrunnerLogRetentionDays(XElement currentElement)
        {
            try
            {
                // Convert.ToInt32 throws on empty or non-numeric text and on values outside the
                // int range. Negative numbers are accepted as given.
                this.ScriptrunnerLogRetentionDays = Convert.ToInt32(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting ScriptrunnerLogRetentionDays: {e.Message}");
            }
        }

        private void SetScriptrunnerMsiMaxRuntime(XElement currentElement)
        {
            try
            {
                // Same conversion rules as the retention days. No range check is made, so 0 or a
                // negative runtime is stored as written.
                this.ScriptrunnerMsiMaxRuntime = Convert.ToInt32(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting ScriptrunnerMsiMaxRuntime: {e.Message}");
            }
        }

        private void SetIsScriptrunnerMsiMaxRuntimeEnabled(XElement currentElement)
        {
            try
            {
                // Convert.ToBoolean on a string accepts the same true or false text as bool.Parse
                // and throws FormatException otherwise.
                this.IsScriptrunnerMsiMaxRuntimeEnabled = Convert.ToBoolean(currentElement.Value);
            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting IsScriptrunnerMsiMaxRuntimeEnabled: {e.Message}");
            }
        }

        /// <summary>
        /// Rebuilds the dictionary from the vendor children of one target element. It makes two
        /// passes so that the AllVendors entry is found first, and the other vendors are read only
        /// when it exists.
        /// </summary>
        private void ReadDefaultOptions(XElement currentElement,
            Dictionary<string, RightClickOptions> defaultOptions)
        {
            // reset internal default dictionary then add the new ones to it
            try
            {
                // The dictionary is cleared before anything is read. If the AllVendors entry is
                // missing, the target ends up empty rather than keeping its old options.
                defaultOptions.Clear();

                RightClickOptions tempOption = null;

                // The first pass stops at the first child whose name is AllVendors, ignoring case.
                // A child with no name attribute is logged and skipped by the inner catch.
                foreach (var vendorElement in currentElement.Elements())
                {
                    try
                    {
                        var vendorName = vendorElement.Attribute("name").Value;
                        if (string.Compare(vendorName, "AllVendors", true) == 0)
                        {
                            tempOption = this.ReadVendorOptions(vendorElement);

                            // Set vendor ID for AllVendors
                            tempOption.VendorId = AllVendors.AllVendorsId;

                            // Set IsResolvedSnapshot from attribute
                            tempOption.IsResolvedSnapshot = ReadResolvedSnapshotAttribute(vendorElement);

                            // The key is always stored as "AllVendors", even when the XML spells
                            // it in a different case.
                            defaultOptions.Add("AllVendors", tempOption);

                            break;
                        }
                    }
                    catch (Exception e)
                    {
                        _log?.LogError($"An error occurred while setting Default Options for the AllVendors node: {e.Message}");
                    }
                }

                // now do all the other vendors, but only if we were able to determine the AllVendors default options after all 
                if (tempOption != null)
                {
                    // The second pass skips the AllVendors child. It adds only vendors whose
                    // inherited attribute is false; vendors with inherited set to true get no
                    // entry in the dictionary.
                    foreach (var vendorElement in currentElement.Elements())
                    {
                        try
                        {
                            var vendorName = vendorElement.Attribute("name").Value;
                            if (string.Compare(vendorName, "AllVendors", true) != 0)
                            {
                                // A missing inherited attribute throws here. The vendor is then
                                // logged and skipped, and the other vendors are still read.
                                bool inheritedDefaults = Convert.ToBoolean((vendorElement.Attribute("inherited")).Value);
                                if (!inheritedDefaults)
                                {
                                    // Read vendor options
                                    var vendorOptions = this.ReadVendorOptions(vendorElement);
                                    
                                    // Read vendorId attribute if present
                                    var vendorIdAttr = vendorElement.Attribute("vendorId");
                                    // A missing or malformed vendorId is ignored, and the VendorId
                                    // that ReadVendorOptions produced stays as it is.
                                    if (vendorIdAttr != null && Guid.TryParse(vendorIdAttr.Value, out Guid parsedVendorId))
                                    {
                                        vendorOptions.VendorId = parsedVendorId;
                                    }
                                    
                                    // Read IsResolvedSnapshot attribute if present
                                    vendorOptions.IsResolvedSnapshot = ReadResolvedSnapshotAttribute(vendorElement);
                                    
                                    // Keys are the vendor names as written. A repeated name makes
                                    // Add throw, so the first entry is kept and the repeat is
                                    // logged.
                                    defaultOptions.Add(vendorName, vendorOptions);
                                }
                            }
                        }
                        catch (Exception e)
                        {
                            _log?.LogError($"An error occurred while setting Default Options for a vendor: {e.Message}");
                        }
                    }
                }
                else
                {
                    // When no usable AllVendors child exists, no vendor entries are added at all.
                    _log?.LogError("Can't find default options for AllVendors node.");
                }


            }
            catch (Exception e)
            {
                _log?.LogError($"An error occurred while setting Default Options for a target: {e.Message}");
            }
        }

        /// <summary>
        /// Reads the resolvedSnapshot attribute from a vendor element.
        /// Returns false if the attribute doesn't exist or has an invalid value.
        /// </summary>
        private static bool ReadResolvedSnapshotAttribute(XElement vendorElement)
        {
            var attr = vendorElement?.Attribute("resolvedSnapshot");
            // A null element, a missing attribute, and text that is not a bool all give false.
            // Only a parsed true gives true.
            return attr != null && bool.TryParse(attr.Value, out var parsed) && parsed;
        }
        #endregion
    }
}
