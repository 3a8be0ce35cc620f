/*
 * Reads individual settings from XML elements into the model's properties. Each Set method takes
 * one element, parses its text or attributes and assigns a property. Most of them catch any
 * exception and log it through _log instead of rethrowing, so a bad element leaves that property
 * as it was while other settings still load. SetDefaultOptions walks target holder elements and
 * hands each target's dictionary to ReadDefaultOptions, which fills it in two passes: the
 * AllVendors entry first, then each non-inherited vendor. SetIntuneADRFilterRule enables a rule's
 * filter values from a list of strings, by the rule's filter type.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using PelbeFen;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;
using evlaDex.Shared.Models;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        #region Private method

        private void SetIntuneADRFilterRule(IntuneDynamicAssignmentFilter rule, List<string> ruleList)
        {
            // The rule is enabled before the switch, so an unmatched filter type or an empty list
            // still leaves it enabled. This method has no try block, so parse and lookup
            // exceptions reach the caller.
            rule.Enabled = true;
            switch (rule.FilterType)
            {
                case Enums.IntuneADRFilterType.SupersedenceState:
                    // Each string is parsed as a bool: the value equal to it is enabled and the
                    // first value not equal is disabled. With values true and false and the list
                    // ["false"], false ends enabled and true disabled. With several strings, the
                    // last one decides. Text that is not a boolean makes bool.Parse throw, and a
                    // missing match makes First throw.
                    foreach (var ruleString in ruleList)
                    {
                        rule.Values.First(s => s.Value.Equals(bool.Parse(ruleString))).Enabled = true;
                        rule.Values.First(s => !s.Value.Equals(bool.Parse(ruleString))).Enabled = false;
                    }
                    break;
                case Enums.IntuneADRFilterType.Severity:
                    foreach (var ruleString in ruleList)
                    {
                        // Enum.Parse with this overload is case-sensitive and throws
                        // ArgumentException for an unknown name. Values are only ever enabled
                        // here, never disabled, so values that were already enabled stay enabled.
                        rule.Values.First(s => s.Value.Equals(Enum.Parse(typeof(Enums.WsusSecurityRating), ruleString))).Enabled = true;
                    }
                    break;
                case Enums.IntuneADRFilterType.Repeat:
                    foreach (var ruleString in ruleList)
                    {
                        // Each string becomes a new enabled value appended to the existing ones,
                        // with no check for duplicates.
                        var newRuleValue = new IntuneADRFilterValue
                        {
                            Enabled = true,
                            Value = ruleString
                        };
                        rule.Values.Add(newRuleValue);
                    }
                    break;
                case Enums.IntuneADRFilterType.UpdateClassification:

                    foreach (var ruleString in ruleList)
                    {
                        // Same pattern as Severity, but each string is parsed against the update
                        // classification enum.
                        rule.Values.First(s => s.Value.Equals(Enum.Parse(typeof(Enums.WsusPackageUpdateClassification), ruleString))).Enabled = true;
                    }
                    break;
            }
        }

        private void SetAllowAppTaskSequence(XElement currentElement)
        {
            try
            {
                // bool.Parse accepts "true" or "false" in any case and ignores surrounding
                // whitespace. Anything else throws, is logged, and the property is left unchanged.
                AllowAppTaskSequence = bool.Parse(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting AllowAppTaskSequence: {exception.Message}");
            }
        }

        private void SetMoveApplications(XElement currentElement)
        {
            try
            {
                // The element's presence alone turns MoveApplications on, and its text is not
                // read. If the ConsoleFolderPath attribute is missing, the throw is logged after
                // MoveApplications has already been set.
                MoveApplications = true;
                ConsoleFolderPath = currentElement.Attribute("ConsoleFolderPath").Value;

            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting MoveApplications: {exception.Message}");
            }
        }

        private void SetAllowDPFromSiteDefaultBoundary(XElement currentElement)
        {
            try
            {
                AllowDPFromSiteDefaultBoundary = bool.Parse(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting AllowDPFromSiteDefaultBoundary: {exception.Message}");
            }
        }

        private void SetRemoveAdminCategoriesFromRetainedApps(XElement currentElement)
        {
            try
            {
                RemoveAdminCategoriesFromRetainedApps = bool.Parse(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting RemoveAdminCategoriesFromRetainedApps: {exception.Message}");
            }
        }

        private void SetRemoveAppVersion(XElement currentElement)
        {
            try
            {
                RemoveAppVersion = bool.Parse(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting RemoveAppVersion: {exception.Message}");
            }
        }

        private void SetDefaultOptions(XElement currentElement)
        {
            try
            {
                // Each child is one options holder. A holder without a target attribute throws
                // into the outer catch, which ends the loop, so later holders are not read.
                foreach (var optionsHolderElement in currentElement.Elements())
                {
                    var target = optionsHolderElement.Attribute("target").Value;

                    // Targets not listed here match no case and are ignored.
                    switch (target)
                    {
                        case "WSUS":
                            // ReadDefaultOptions clears and refills the dictionary it is given.
                            // The target's current entries are therefore replaced, not merged, and
                            // the filled dictionary is assigned back to the same member.
                            var defaultWsusOptions = DefaultRightClickOptionsForWsus;
                            ReadDefaultOptions(optionsHolderElement, defaultWsusOptions);
                            DefaultRightClickOptionsForWsus = defaultWsusOptions;
                            break;

                        case "SCCM":
                            var defaultSccmOptions = DefaultRightClickOptionsForSccm;
                            ReadDefaultOptions(optionsHolderElement, defaultSccmOptions);
                            DefaultRightClickOptionsForSccm = defaultSccmOptions;
                            break;

                        case "CustomSCCM":
                            var defaultCustomSccmOptions = DefaultRightClickOptionsForCustomSccm;
                            ReadDefaultOptions(optionsHolderElement, defaultCustomSccmOptions);
                            DefaultRightClickOptionsForCustomSccm = defaultCustomSccmOptions;
                            break;

                        case "WinGetSCCM":
                            var defaultWinGetSccmOptions = DefaultRightClickOptionsForWinGetSccm;
                            ReadDefaultOptions(optionsHolderElement, defaultWinGetSccmOptions);
                            DefaultRightClickOptionsForWinGetSccm = defaultWinGetSccmOptions;
                            break;

                        case "Intune":
                            // Intune defaults go only to the first tenant. An empty IntuneTenants
                            // throws here, which is logged and skips any later holders.
                            var defaultIntuneOptions = IntuneTenants[0].DefaultRightClickOptionsForIntuneApps;
                            ReadDefaultOptions(optionsHolderElement, defaultIntuneOptions);
                            IntuneTenants[0].DefaultRightClickOptionsForIntuneApps = defaultIntuneOptions;
                            break;
                    }
                }
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting DefaultOptions: {exception.Message}");
            }
        }

        private void SetRepublishedUpdatesAppendDatetime(XElement currentElement)
        {
            try
            {
                RepublishedUpdatesAppendDatetime = bool.Parse(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting RepublishedUpdatesAppendDatetime: {exception.Message}");
            }
        }

        private void SetWsusPublishingConcurrency(XElement currentElement)
        {
            try
            {
                // TryParse does not throw. For example, "4" sets 4, while "0", "-1" or "abc" leave
                // the prior value.
                if (int.TryParse(currentElement.Value, out var value) && value > 0)
                {
                    WsusPublishingConcurrency = value;
                }
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting WsusPublishingConcurrency: {exception.Message}");
            }
        }

        private void SetAutomaticCleanup(XElement currentElement)
        {
            try
            {
                EnableAutomaticCleanup = bool.Parse(currentElement.Value);
                if (EnableAutomaticCleanup == false)
                {
                    // With cleanup off, the VelverenOnly attribute is not read and need not exist.
                    DeleteOnlyVELVERENUpdates = false;
                }
                else
                {
                    // With cleanup on, VelverenOnly is required; if it is missing, the exception
                    // also skips deleteUnneededUpdateFiles.
                    DeleteOnlyVELVERENUpdates = bool.Parse(currentElement.Attribute("VelverenOnly").Value);
                }

                // Handle deleteUnneededUpdateFiles attribute (optional)
                if (currentElement.Attribute("deleteUnneededUpdateFiles") != null)
                {
                    DeleteUnneededUpdateFiles = bool.Parse(currentElement.Attribute("deleteUnneededUpdateFiles").Value);
                }
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting EnableAutomaticCleanup: {exception.Message}");
            }
        }

        private void SetScriptrunnerLogRetentionDays(XElement currentElement)
        {
            try
            {
                // Convert.ToInt32 throws on non-numeric text or values outside the int range. Both
                // are logged, and negative numbers are accepted as they are.
                ScriptrunnerLogRetentionDays = Convert.ToInt32(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting ScriptrunnerLogRetentionDays: {exception.Message}");
            }
        }

        private void SetScriptrunnerMsiMaxRuntime(XElement currentElement)
        {
            try
            {
                ScriptrunnerMsiMaxRuntime = Convert.ToInt32(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting ScriptrunnerMsiMaxRuntime: {exception.Message}");
            }
        }

        private void SetIsScriptrunnerMsiMaxRuntimeEnabled(XElement currentElement)
        {
            try
            {
                // Convert.ToBoolean on a string accepts only "true" or "false" text, in any case.
                // "1" throws and is logged.
                IsScriptrunnerMsiMaxRuntimeEnabled = Convert.ToBoolean(currentElement.Value);
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting IsScriptrunnerMsiMaxRuntimeEnabled: {exception.Message}");
            }
        }

        /// <summary>
        /// Fills defaultOptions in two passes, because non-AllVendors vendors are read only once an
        /// AllVendors entry has been found. Errors on single vendors are logged per vendor, and the
        /// remaining vendors are still read.
        /// </summary>
        private void ReadDefaultOptions(XElement currentElement, Dictionary<string, RightClickOptions> defaultOptions)
        {

            try
            {
                // Clearing first means that a missing AllVendors node leaves the dictionary empty
                // rather than holding stale entries.
                defaultOptions.Clear();
                RightClickOptions? allVendorsOption = null;
                // The first pass stops at the first child whose name equals AllVendors, ignoring
                // case. Any later AllVendors children are ignored, and the second pass skips them
                // too.
                foreach (var vendorElement in currentElement.Elements())
                {
                    try
                    {
                        // A child without a name attribute throws. The inner catch logs it and
                        // moves on to the next child.
                        var vendorName = vendorElement.Attribute("name").Value;
                        if (string.Compare(vendorName, "AllVendors", true) == 0)
                        {
                            allVendorsOption = ReadVendorOptions(vendorElement);
                            allVendorsOption.VendorId = AllVendors.AllVendorsId;
                            allVendorsOption.IsResolvedSnapshot = ReadResolvedSnapshotAttribute(vendorElement);
                            // The entry is stored under the fixed key "AllVendors", whatever
                            // casing the element used.
                            defaultOptions.Add("AllVendors", allVendorsOption);
                            break;
                        }
                    }
                    catch (Exception exception)
                    {
                        _log?.LogError($"An error occurred while setting Default Options for the AllVendors node: {exception.Message}");
                    }
                }

                if (allVendorsOption != null)
                {
                    foreach (var vendorElement in currentElement.Elements())
                    {
                        try
                        {
                            var vendorName = vendorElement.Attribute("name").Value;
                            if (string.Compare(vendorName, "AllVendors", true) != 0)
                            {
                                // The inherited attribute is required on every other vendor; if it
                                // is missing, the throw is logged and that vendor is skipped.
                                // Vendors marked inherited="true" get no entry at all.
                                var keywordInherited = Convert.ToBoolean(vendorElement.Attribute("inherited").Value);
                                if (keywordInherited == false)
                                {
                                    var vendorOption = ReadVendorOptions(vendorElement);

                                    // Parse vendorId if available, otherwise store null for backward compatibility
                                    var vendorIdAttr = vendorElement.Attribute("vendorId");
                                    // A vendorId that is absent or not a valid GUID leaves
                                    // VendorId unassigned here, instead of failing the vendor.
                                    if (vendorIdAttr != null && Guid.TryParse(vendorIdAttr.Value, out var vendorId))
                                    {
                                        vendorOption.VendorId = vendorId;
                                    }

                                    vendorOption.IsResolvedSnapshot = ReadResolvedSnapshotAttribute(vendorElement);
                                    // A name that is already a key makes Add throw. The inner
                                    // catch logs it, and the first entry is kept.
                                    defaultOptions.Add(vendorName, vendorOption);
                                }
                            }
                        }
                        catch (Exception exception)
                        {
                            _log?.LogError($"An error occurred while setting Default Options for a vendor: {exception.Message}");
                        }
                    }
                }
                else
                {
                    _log?.LogError("Can't find default options for AllVendors node.");
                }
            }
            catch (Exception exception)
            {
                _log?.LogError($"An error occurred while setting Default Options for a target: {exception.Message}");
            }
        }

        // Parses the optional VELVEREN-managed snapshot flag on a vendor element. Hand-edited
        // installs without the attribute keep manual-curation semantics.
        private static bool ReadResolvedSnapshotAttribute(XElement? vendorElement)
        {
            var attribute = vendorElement?.Attribute("resolvedSnapshot");
            // Returns true only when the attribute exists and parses as true. For example, "TRUE"
            // gives true, while "yes", "false" or a missing attribute give false.
            return attribute != null && bool.TryParse(attribute.Value, out var parsed) && parsed;
        }
        #endregion Private Methods
    }
}
