/*
 * Reads the scheduling, sync-report and application-list sections of the settings XML into
 * CoreSettings properties. The legacy single schedule comes from SetScheduleFromXml, while
 * Schedule elements become SyncScheduleEntry objects through ReadSyncScheduleModelFromXml and
 * ReadSyncScopeFromXml. EnsureSyncSchedulesFromLegacy, SyncSingleScheduleEntryFromLegacy and
 * MirrorLegacyScheduleFromFirstEntry copy values between the legacy fields and the SyncSchedules
 * list in either direction. Each parser catches exceptions and logs them through _log, so values
 * assigned before a failure stay in place and loading continues. Application lists get one
 * SearchPattern per child element: two lists go through SplitDualBinaryProduct and the others are
 * appended directly.
 */
using velveren.Logger.Extensions;
using AlroRex.Reporting;
using PelbeFen;
using TordeNia;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml.Linq;
using static PelbeFen.Enums;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        #region XML Deserialization [Xml]
        /// <summary>Parses the sync schedule from XML</summary>
        private void SetScheduleFromXml(XElement currentElement)
        {
            // Any failure not caught by an inner try lands in the final catch and is logged,
            // including a missing method attribute, whose .Value throws; properties assigned
            // before that point keep their new values.
            try
            {
                // Reset first so that a missing or unparsable attribute leaves the flag false
                // rather than whatever an earlier load set.
                RunMissedSyncOnStartup = false;

                var scheduleRunMissedAttribute = currentElement.Attribute("runmissedsynconstartup");
                if (scheduleRunMissedAttribute != null && bool.TryParse(scheduleRunMissedAttribute.Value, out var scheduleRunMissed))
                {
                    RunMissedSyncOnStartup = scheduleRunMissed;
                }

                // The method attribute picks how the element text is read (interval or time); a
                // value matching no case leaves ScheduleMethod unchanged.
                var scheduleMethod = currentElement.Attribute("method").Value;
                switch (scheduleMethod ?? "")
                {
                    case "Never":
                        
                        ScheduleMethod = SyncScheduleType.Never;
                        break;
                    case "Hourly":                        
                        ScheduleMethod = SyncScheduleType.Hourly;
                        // int.TryParse writes 0 on failure, so the initial 4 does not survive bad
                        // text; the clamp below turns it back into 4.
                        int hourly = 4;
                        int.TryParse(currentElement.Value, out hourly);
                        // Keeps the interval within 4 to 23: "30" gives min(30,23)=23, "2" gives
                        // max(2,4)=4, and "abc" parses to 0 and becomes 4.
                        HourlyInterval = Math.Max(Math.Min(hourly, 23), 4);
                        break;
                    case "Daily":
                        {
                        ScheduleMethod = SyncScheduleType.Daily;
                        string time = currentElement.Value;
                        // The time string is passed by ref, but any change GetTime makes stays in
                        // the local and is not written back to the element.
                        ScheduleTime = GetTime(ref time);
                        break;
                        }
                    case "Weekly":
                        {
                        ScheduleMethod = SyncScheduleType.Weekly;
                        var timeString = currentElement.Value;
                        // Friday is the fallback day if the day attribute is missing or GetDay
                        // throws; the inner catch logs and parsing still reaches the time.
                        ScheduleDay = DayOfWeek.Friday;
                        try
                        {
                                var dayString = currentElement.Attribute("day").Value;
                                ScheduleDay = GetDay(ref dayString);
                                // GetDay may rewrite the string it receives by ref, and that form
                                // is stored back into the day attribute of the in-memory XML.
                                currentElement.Attribute("day").Value = dayString;
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while setting Settings from XML: {ex.Message}");                            
                        }
                        // The time is parsed after the day block, so a bad day still produces a
                        // schedule time.
                        ScheduleTime = GetTime(ref timeString);
                        break;
                        }
                    case "Monthly":
                        {
                            ScheduleMethod = SyncScheduleType.Monthly;
                            var timeString = currentElement.Value;

                            // Day 15 is the fallback when the date attribute is missing or not
                            // numeric; no range check follows, so "31" is stored as given.
                            ScheduleDate = 15;

                            try
                            {
                                ScheduleDate = Int32.Parse(currentElement.Attribute("date").Value);
                            }
                            catch (Exception ex)
                            {
                                _log?.LogError($"An error occurred while setting Settings from XML: {ex.Message}");                                
                            }
                            ScheduleTime = GetTime(ref timeString);
                            break;
                        }
                    case "DayOfTheNthWeek":
                        {
                            ScheduleMethod = SyncScheduleType.DayOfTheNthWeek;
                            string time = currentElement.Value;
                            ScheduleDay = DayOfWeek.Friday;
                            // Friday and rank 1 are the fallbacks if the day or rank attributes
                            // fail.
                            ScheduleRank = 1;                            
                            try
                            {                                
                                var dayString = currentElement.Attribute("day").Value;
                                ScheduleDay = GetDay(ref dayString);
                                currentElement.Attribute("day").Value = dayString;
                                // Rank is read only after the day succeeds; if GetDay throws, rank
                                // stays 1 and the offset attributes are never read.
                                ScheduleRank = int.Parse(currentElement.Attribute("rank").Value);
                                //older xml configuration files may not have this, so dont throw an error if not found
                                try
                                {
                                    // If addoffset parses but offset does not, AddOffsetDay takes
                                    // the new value while OffsetDay keeps its previous one, and
                                    // the empty catch reports neither case.
                                    AddOffsetDay = bool.Parse(currentElement.Attribute("addoffset").Value);
                                    OffsetDay = int.Parse(currentElement.Attribute("offset").Value);
                                }
                                catch { }
                            }
                            catch (Exception ex)
                            {
                                _log?.LogError($"An error occurred while setting Settings from XML: {ex.Message}");                                
                            }
                            ScheduleTime = GetTime(ref time);
                            break;
                        }

                    case "LastWeekDayOfTheMonth":
                        {
                            // This method uses only the day and the time; ScheduleRank and
                            // ScheduleDate keep their previous values.
                            var timeString = currentElement.Value;

                            ScheduleMethod = SyncScheduleType.LastWeekDayOfTheMonth;

                            ScheduleDay = DayOfWeek.Friday;

                            try
                            {
                                var dayString = currentElement.Attribute("day").Value;
                                ScheduleDay = GetDay(ref dayString);
                                currentElement.Attribute("day").Value = dayString;
                            }
                            catch (Exception ex)
                            {
                                _log?.LogError($"An error occurred while setting Settings from XML: {ex.Message}");                                
                            }
                            ScheduleTime = GetTime(ref timeString);

                            break;
                        }
                    case "LastDayOfTheMonth":
                        {
                            // Only the time is read here; day, date and rank keep their previous
                            // values.
                            string timeString = currentElement.Value;
                            ScheduleMethod = SyncScheduleType.LastDayOfTheMonth;
                            ScheduleTime = GetTime(ref timeString);
                            break;
                        }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting Settings from XML: {ex.Message}");
            }
        }

        private void SetSyncSchedulesFromXml(XElement schedulesElement)
        {
            // SyncSchedules is replaced only after the whole loop finishes, so an exception on any
            // entry leaves the previous list untouched and drops every entry read so far.
            try
            {
                var entries = new List<SyncScheduleEntry>();
                foreach (var scheduleElement in schedulesElement.Elements("Schedule"))
                {
                    // A missing name falls back to the default label; a 70-character name keeps
                    // its first 64 characters and logs a warning.
                    var rawName = (string)scheduleElement.Attribute("name") ?? "Default schedule";
                    if (rawName.Length > 64)
                    {
                        _log?.LogWarning($"Schedule name '{rawName}' exceeds the {64} character limit and was truncated on load.");
                        rawName = rawName.Substring(0, 64);
                    }

                    // Defaults when attributes are missing or invalid: a fresh Guid (different on
                    // each load), enabled true, run-missed false and SkipIfRunning overlap.
                    // Enum.IsDefined rejects numeric text such as "99", which Enum.TryParse would
                    // accept.
                    var entry = new SyncScheduleEntry
                    {
                        Id = Guid.TryParse((string)scheduleElement.Attribute("id"), out var id) ? id : Guid.NewGuid(),
                        Name = rawName,
                        Enabled = bool.TryParse((string)scheduleElement.Attribute("enabled"), out var enabled) ? enabled : true,
                        RunMissedOnStartup = bool.TryParse((string)scheduleElement.Attribute("runmissedsynconstartup"), out var runMissed) && runMissed,
                        OverlapBehavior = Enum.TryParse((string)scheduleElement.Attribute("overlap"), true, out ScheduleOverlapBehavior overlapBehavior) && Enum.IsDefined(typeof(ScheduleOverlapBehavior), overlapBehavior)
                            ? overlapBehavior
                            : ScheduleOverlapBehavior.SkipIfRunning,
                        Recurrence = ReadSyncScheduleModelFromXml(scheduleElement),
                        Scope = ReadSyncScopeFromXml(scheduleElement.Element("Scope")),
                    };
                    entries.Add(entry);
                }

                SyncSchedules = entries;
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SyncSchedules from XML: {ex.Message}");
            }
        }

        /// <summary>Reads recurrence attributes from a Schedule element.</summary>
        private SyncScheduleModel ReadSyncScheduleModelFromXml(XElement scheduleElement)
        {
            // Each attribute overrides the model's default only if it parses; bad values are
            // ignored without logging, unlike the legacy parser.
            var model = new SyncScheduleModel
            {
                RunMissedSyncOnStartup = bool.TryParse((string)scheduleElement.Attribute("runmissedsynconstartup"), out var runMissed) && runMissed
            };

            // A missing method becomes "Never". This Enum.TryParse is case-sensitive, so "weekly"
            // fails and ScheduleType keeps the model default.
            var methodValue = (string)scheduleElement.Attribute("method") ?? SyncScheduleType.Never.ToString();
            if (Enum.TryParse(methodValue, out SyncScheduleType scheduleType))
            {
                model.ScheduleType = scheduleType;
            }

            // Unlike the legacy path, no 4 to 23 clamp is applied to the interval here.
            if (int.TryParse((string)scheduleElement.Attribute("hourlyinterval"), out var hourlyInterval))
            {
                model.HourlyInterval = hourlyInterval;
            }

            if (Enum.TryParse((string)scheduleElement.Attribute("day"), out DayOfWeek scheduleDay))
            {
                model.ScheduleDay = scheduleDay;
            }

            if (int.TryParse((string)scheduleElement.Attribute("date"), out var scheduleDate))
            {
                model.ScheduleDate = scheduleDate;
            }

            if (int.TryParse((string)scheduleElement.Attribute("rank"), out var scheduleRank))
            {
                model.ScheduleRank = scheduleRank;
            }

            // The offset is read only when addoffset parses; a missing or non-numeric offset then
            // becomes 0.
            if (bool.TryParse((string)scheduleElement.Attribute("addoffset"), out var addOffset))
            {
                model.AddOffsetDay = addOffset;
                model.OffsetDay = int.TryParse((string)scheduleElement.Attribute("offset"), out var offset)
                    ? offset
                    : 0;
            }

            // The time attribute is preferred, and the element text is the fallback, which is
            // where the legacy format keeps the time.
            var timeString = (string)scheduleElement.Attribute("time");
            if (string.IsNullOrWhiteSpace(timeString))
            {
                timeString = scheduleElement.Value;
            }

            model.ScheduleTime = GetTime(ref timeString);
            model.RunMissedSyncOnStartup = model.RunMissedSyncOnStartup || RunMissedOnStartupFromEntry(scheduleElement);
            return model;
        }

        private void SetSyncReportFromXml(XElement reportElement)
        {
            // Each attribute is handled on its own; one that is missing or unparsable leaves its
            // property at the previous value.
            try
            {
                if (Enum.TryParse((string)reportElement.Attribute("mode"), out SyncReportMode reportMode))
                {
                    SyncReportMode = reportMode;
                }

                // Parsed with the invariant culture, so for example "07:30" yields 7 hours 30
                // minutes.
                if (TimeSpan.TryParse((string)reportElement.Attribute("dailytime"), CultureInfo.InvariantCulture, out var dailyTime))
                {
                    SyncReportDailyTime = dailyTime;
                }

                // Text without an offset is treated as UTC, and text with an offset is converted
                // to UTC, so the stored value is always in UTC.
                if (DateTime.TryParse((string)reportElement.Attribute("lastdigestutc"), CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal | DateTimeStyles.AdjustToUniversal, out var lastDigestUtc))
                {
                    SyncReportLastDigestUtc = lastDigestUtc;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting SyncReport from XML: {ex.Message}");
            }
        }

        /// <summary>Reads run-missed-on-startup from the schedule entry element.</summary>
        private static bool RunMissedOnStartupFromEntry(XElement scheduleElement)
        {
            // True only when the attribute parses as true, case-insensitively; a missing attribute
            // or any other text gives false.
            return bool.TryParse((string)scheduleElement.Attribute("runmissedsynconstartup"), out var runMissed) && runMissed;
        }

        private SyncScope ReadSyncScopeFromXml(XElement scopeElement)
        {
            // No Scope element means a full scope; a present element starts from a new SyncScope
            // and overrides only what parses.
            if (scopeElement == null)
                return SyncScope.Full;

            var scope = new SyncScope();

            // Case-sensitive parse; unparsable targets or sources keep the defaults of the new
            // SyncScope.
            if (Enum.TryParse((string)scopeElement.Attribute("targets"), out PublishTargets targets))
            {
                scope.Targets = targets;
            }

            if (Enum.TryParse((string)scopeElement.Attribute("sources"), out SyncSourceFilter sources))
            {
                scope.Sources = sources;
            }

            scope.IntuneTenantIds = SplitIdList((string)scopeElement.Attribute("intunetenantids"));

            // Missing or non-boolean text gives false.
            scope.PriorityOnly = bool.TryParse((string)scopeElement.Attribute("priorityonly"), out var priorityOnly) && priorityOnly;

            return scope;
        }

        private static List<string> SplitIdList(string value)
        {
            // Null, empty or whitespace input yields an empty list, never null, so callers can
            // enumerate the result directly.
            if (string.IsNullOrWhiteSpace(value))
                return new List<string>();

            // Splits on semicolons and trims each item: "a; b;;c" gives "a", "b" and "c", because
            // the empty slot between ";;" is removed.
            return value.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(item => item.Trim())
                .ToList();
        }

        /// <summary>Builds a list with the legacy settings entry when no schedules exist.</summary>
        private void EnsureSyncSchedulesFromLegacy()
        {
            // Any loaded schedule counts as configured; only a null or empty list triggers the
            // fallback to one legacy-based entry.
            if (SyncSchedules != null && SyncSchedules.Count > 0)
                return;

            SyncSchedules = new List<SyncScheduleEntry>
            {
                CreateSyncScheduleEntryFromLegacy()
            };
        }

        /// <summary>Creates a multi-schedule entry from the legacy single-schedule properties.</summary>
        private SyncScheduleEntry CreateSyncScheduleEntryFromLegacy()
        {
            // Uses the fixed LegacyDefaultId rather than a new Guid, so repeated calls produce
            // entries with the same Id. Enabled is false exactly when ScheduleMethod is Never, and
            // the recurrence also carries the priority and ConfigMgr sync fields.
            return new SyncScheduleEntry
            {
                Id = SyncScheduleEntry.LegacyDefaultId,
                Name = "Default schedule",
                Enabled = ScheduleMethod != SyncScheduleType.Never,
                RunMissedOnStartup = RunMissedSyncOnStartup,
                Scope = SyncScope.Full,
                Recurrence = new SyncScheduleModel
                {
                    ScheduleType = ScheduleMethod,
                    HourlyInterval = HourlyInterval,
                    ScheduleTime = ScheduleTime,
                    ScheduleDay = ScheduleDay,
                    ScheduleDate = ScheduleDate,
                    ScheduleRank = ScheduleRank,
                    OffsetDay = OffsetDay,
                    AddOffsetDay = AddOffsetDay,
                    RunMissedSyncOnStartup = RunMissedSyncOnStartup,
                    LaunchConfigManagerSupSync = LaunchConfigManagerSupSync,
                    EnableSyncPriority = EnableSyncPriority,
                    SyncPriorityMinimumSeverity = SyncPriorityMinimumSeverity,
                    SyncPriorityMinimumCveCount = SyncPriorityMinimumCveCount
                }
            };
        }

        /// <summary>Keeps the legacy default schedule entry aligned with the legacy settings fields.</summary>
        private void SyncSingleScheduleEntryFromLegacy()
        {
            // Acts only when exactly one entry exists; zero or several entries are left as they
            // are.
            if (SyncSchedules == null || SyncSchedules.Count != 1)
                return;

            var entry = SyncSchedules[0];
            var legacy = CreateSyncScheduleEntryFromLegacy();
            entry.Enabled = legacy.Enabled;
            entry.RunMissedOnStartup = legacy.RunMissedOnStartup;

            // A legacy method of Never only marks the entry disabled, and its previous recurrence
            // type is kept. For example, a Weekly entry with a legacy method of Never ends up with
            // Enabled false and type Weekly, and the other fields come from the legacy values.
            if (ScheduleMethod == SyncScheduleType.Never && entry.Recurrence != null)
            {
                legacy.Recurrence.ScheduleType = entry.Recurrence.ScheduleType;
            }

            // The recurrence is replaced by a new object, so code holding the old recurrence does
            // not see these values.
            entry.Recurrence = legacy.Recurrence;
            // The existing scope is kept, and only a null scope is replaced with a full one.
            entry.Scope = entry.Scope ?? SyncScope.Full;
        }

        /// <summary>Keeps legacy schedule properties aligned with the first configured schedule.</summary>
        private void MirrorLegacyScheduleFromFirstEntry()
        {
            // Only the first entry is mirrored; a null or empty list, or a null recurrence,
            // changes nothing.
            var schedule = SyncSchedules?.FirstOrDefault();
            var recurrence = schedule?.Recurrence;
            if (recurrence == null)
                return;

            // A disabled entry maps to Never, the reverse of how CreateSyncScheduleEntryFromLegacy
            // derives Enabled. The priority and ConfigMgr sync fields are not copied back.
            ScheduleMethod = schedule.Enabled ? recurrence.ScheduleType : SyncScheduleType.Never;
            HourlyInterval = recurrence.HourlyInterval;
            ScheduleTime = recurrence.ScheduleTime;
            ScheduleDay = recurrence.ScheduleDay;
            ScheduleDate = recurrence.ScheduleDate;
            ScheduleRank = recurrence.ScheduleRank;
            AddOffsetDay = recurrence.AddOffsetDay;
            OffsetDay = recurrence.OffsetDay;
            RunMissedSyncOnStartup = schedule.RunMissedOnStartup;
        }


        /// <summary>Parses EnableWsusUpdates from XML</summary>
        private void SetEnableWsusUpdates(XElement currentElement)
        {
            try
            {
                // Accepts "true" or "false" in any case; other text throws, is logged, and leaves
                // EnableWsusUpdates unchanged.
                EnableWsusUpdates = Convert.ToBoolean(currentElement.Value);
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while setting EnableWsusUpdates: {ex.Message}");            }
        }

        /// <summary>Parses UpdatableApplications from XML</summary>
        private void SetUpdatableApplicationsFromXml(XElement searchPatternsNode)
        {
            try
            {
                // Nodes() also returns text and comment nodes, so only elements are parsed. Items
                // are appended to the existing list, which is not cleared first, and a bad element
                // is logged and skipped without stopping the others.
                foreach (var node in searchPatternsNode.Nodes())
                {
                    if (node.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        SearchPattern searchPattern = null;
                        try
                        {
                            searchPattern = new SearchPattern((XElement)node);

                            if (searchPattern != null)
                            {
                                // A property cannot be passed by ref, so a local is used; if
                                // SplitDualBinaryProduct reassigns it, only the local changes and
                                // UpdatableApplications keeps the original list object.
                                var list = UpdatableApplications;
                                SplitDualBinaryProduct(searchPattern, ref list);
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while creating a SearchPattern for WSUS updates: {ex.Message}");                        
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while getting Search Pattern from XML: {ex.Message}");
            }
        }

        /// <summary>Parses CustomUpdatableApplications from XML</summary>
        private void SetCustomUpdatableApplicationsFromXml(XElement searchPatternsNode)
        {
            try
            {
                foreach (var node in searchPatternsNode.Nodes())
                {
                    if (node.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        SearchPattern searchPattern = null;
                        try
                        {
                            searchPattern = new SearchPattern((XElement)node);

                            if (searchPattern != null)
                            {
                                // Custom patterns are added directly, without going through
                                // SplitDualBinaryProduct as UpdatableApplications does.
                                CustomUpdatableApplications.Add(searchPattern);
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while creating a SearchPattern for custom WSUS updates: {ex.Message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while getting Search Pattern from XML: {ex.Message}");
            }
        }

        /// <summary>Parses InstallableApplications from XML</summary>
        private void SetInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (var node in packagesNode.Nodes())
                {
                    if (node.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        SearchPattern searchPattern = null;

                        try
                        {
                            searchPattern = new SearchPattern((XElement)node);


                            if (searchPattern != null)
                            {
                                // Same local-by-ref pattern as for UpdatableApplications: a
                                // reassignment inside SplitDualBinaryProduct does not replace the
                                // InstallableApplications property.
                                var list = InstallableApplications;
                                SplitDualBinaryProduct(searchPattern, ref list);
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while creating a SearchPattern for ConfigMgr applications: {ex.Message}");                            
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while getting Search Pattern from XML: {ex.Message}");
            }
        }


        /// <summary>Parses CustomInstallableApplications from XML</summary>
        private void SetCustomInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (var node in packagesNode.Nodes())
                {
                    if (node.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        SearchPattern searchPattern = null;

                        try
                        {
                            searchPattern = new SearchPattern((XElement)node);


                            if (searchPattern != null)
                            {
                                // Added directly without SplitDualBinaryProduct; elements that
                                // fail are logged and skipped.
                                CustomInstallableApplications.Add(searchPattern);
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while creating a SearchPattern for custom ConfigMgr applications: {ex.Message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while getting Search Pattern from XML: {ex.Message}");
            }
        }

        /// <summary>Parses WinGetInstallableApplications from XML</summary>
        private void SetWinGetInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (var node in packagesNode.Nodes())
                {
                    if (node.NodeType == System.Xml.XmlNodeType.Element)
                    {
                        SearchPattern searchPattern = null;

                        try
                        {
                            searchPattern = new SearchPattern((XElement)node);


                            if (searchPattern != null)
                            {
                                // WinGet patterns are also added directly, one per child element
                                // that constructs successfully.
                                WinGetInstallableApplications.Add(searchPattern);
                            }
                        }
                        catch (Exception ex)
                        {
                            _log?.LogError($"An error occurred while creating a SearchPattern for WinGet ConfigMgr applications: {ex.Message}");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                _log?.LogError($"An error occurred while getting Search Pattern from XML: {ex.Message}");
            }
        }

        #endregion
    }
}
