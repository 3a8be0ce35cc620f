/*
 * Reads schedule, sync-report and application-pattern settings out of XML elements into
 * CoreSettings properties. Schedules exist in two forms: the flat legacy properties
 * (ScheduleMethod, ScheduleTime and the rest), set by SetScheduleFromXml, and the SyncSchedules
 * list, built from Schedule elements by SetSyncSchedulesFromXml. EnsureSyncSchedulesFromLegacy and
 * SyncSingleScheduleEntryFromLegacy carry the flat values into the list, and
 * MirrorLegacyScheduleFromFirstEntry copies the first entry back into them. While the list loads,
 * the ids of entries lacking priority attributes go into three sets that ApplyLegacyPriority later
 * uses. Most readers catch and log their own exceptions, leaving earlier values in place.
 */
using LiteDB;
using velveren.Logger.Extensions;
using AlroRex.Reporting;
using PelbeFen;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Xml;
using System.Xml.Linq;

namespace AlroRex.Settings
{
    public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
    {
        #region Private Methods
        /// <summary>
        /// Sets the flat schedule properties. The "method" attribute picks the schedule type, and
        /// the element text holds the time, or the interval for Hourly. A missing "method"
        /// attribute throws at .Value, which the outer catch logs after RunMissedSyncOnStartup has
        /// already been set. A method string matching no case leaves the other schedule properties
        /// unchanged.
        /// </summary>
        void SetScheduleFromXml(XElement currentElement)
        {
            try
            {
                // Reset first so a missing or unparsable attribute yields false rather than the
                // value from an earlier load.
                RunMissedSyncOnStartup = false;

                if (currentElement.Attribute("runmissedsynconstartup") is XAttribute xAtt &&
                    bool.TryParse(xAtt.Value, out bool oAtt))
                {
                    RunMissedSyncOnStartup = oAtt;
                }

                string strValue = currentElement.Attribute("method").Value;
                switch (strValue)
                {
                    case "Never":
                        ScheduleMethod = Enums.SyncScheduleType.Never;
                        break;
                    case "Hourly":
                        ScheduleMethod = Enums.SyncScheduleType.Hourly;
                        int hrSchedule = 4;
                        // int.TryParse writes 0 on failure, which overwrites the initial 4. The
                        // clamp below then lifts that 0 back to 4.
                        int.TryParse(currentElement.Value, out hrSchedule);
                        // Keeps the interval within 4..23. For example, "30" becomes 23, "2"
                        // becomes 4, and "abc" parses to 0 and becomes 4.
                        HourlyInterval = Math.Max(Math.Min(hrSchedule, 23), 4);
                        break;
                    case "Daily":
                        ScheduleMethod = Enums.SyncScheduleType.Daily;
                        string strDaily = currentElement.Value;
                        // The text is passed to GetTime by ref, but any rewritten string is not
                        // stored back on the element, unlike the day attribute in the cases below.
                        ScheduleTime = GetTime(ref strDaily);
                        break;
                    case "Weekly":
                        ScheduleMethod = Enums.SyncScheduleType.Weekly;
                        string strWeekly = currentElement.Value;
                        // Friday stays as the day if the "day" attribute is missing, because
                        // .Value then throws and the catch below logs it.
                        ScheduleDay = DayOfWeek.Friday;
                        try
                        {
                            string day = currentElement.Attribute("day").Value;
                            ScheduleDay = GetDay(ref day);
                            // GetDay may change the day text, and that text is written back into
                            // the attribute, so the in-memory XML carries the updated value.
                            currentElement.Attribute("day").Value = day;
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while setting Settings from XML: " + ex.Message); }
                        ScheduleTime = GetTime(ref strWeekly);
                        break;
                    case "Monthly":
                        ScheduleMethod = Enums.SyncScheduleType.Monthly;
                        string strMonthly = currentElement.Value;
                        // Day 15 is kept when "date" is missing or not an integer, because
                        // int.Parse throws into the catch. No range check is applied to the parsed
                        // value here.
                        ScheduleDate = 15;
                        try { ScheduleDate = int.Parse(currentElement.Attribute("date").Value); }
                        catch (Exception ex) { _log?.LogError("An error occurred while setting Settings from XML: " + ex.Message); }
                        ScheduleTime = GetTime(ref strMonthly);
                        break;
                    case "DayOfTheNthWeek":
                        ScheduleMethod = Enums.SyncScheduleType.DayOfTheNthWeek;
                        string strDayOfTheNthWeek = currentElement.Value;
                        ScheduleDay = DayOfWeek.Friday;
                        // Day and rank share one try block. If the day fails, the rank is never
                        // read, even when present. If the rank fails, the parsed day is kept with
                        // rank 1.
                        ScheduleRank = 1;
                        try
                        {
                            string day = currentElement.Attribute("day").Value;
                            ScheduleDay = GetDay(ref day);
                            currentElement.Attribute("day").Value = day;
                            ScheduleRank = int.Parse(currentElement.Attribute("rank").Value);
                            // The offset pair is optional, and its failures are swallowed without
                            // logging. If "addoffset" parses but "offset" does not, AddOffsetDay
                            // is set while OffsetDay keeps its previous value.
                            try
                            {
                                AddOffsetDay = bool.Parse(currentElement.Attribute("addoffset").Value);
                                OffsetDay = int.Parse(currentElement.Attribute("offset").Value);
                            }
                            catch { }
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while setting Settings from XML: " + ex.Message); }
                        ScheduleTime = GetTime(ref strDayOfTheNthWeek);
                        break;
                    case "LastWeekDayOfTheMonth":
                        // Handled like Weekly: Friday is the default day, and the day text is
                        // written back after GetDay.
                        string strLastWeekDayOfTheMonthWeek = currentElement.Value;
                        ScheduleMethod = Enums.SyncScheduleType.LastWeekDayOfTheMonth;
                        ScheduleDay = DayOfWeek.Friday;
                        try
                        {
                            string day = currentElement.Attribute("day").Value;
                            ScheduleDay = GetDay(ref day);
                            currentElement.Attribute("day").Value = day;
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while setting Settings from XML: " + ex.Message); }
                        ScheduleTime = GetTime(ref strLastWeekDayOfTheMonthWeek);
                        break;
                    case "LastDayOfTheMonth":
                        // Only a time is needed, since the day is implied by the month's end.
                        string strLastWeek = currentElement.Value;
                        ScheduleMethod = Enums.SyncScheduleType.LastDayOfTheMonth;
                        ScheduleTime = GetTime(ref strLastWeek);
                        break;
                }
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting Settings from XML: " + ex.Message);
            }
        }

        /// <summary>Only assigns priority values to schedules that had no serialized priority fields on disk (legacy migration).</summary>
        void ApplyLegacyPriority(HashSet<Guid> ids, Action<SyncScheduleModel> apply)
        {
            // An empty id set or a null list returns early. Null entries and entries without a
            // Recurrence are skipped, so apply is never passed null.
            if (ids.Count == 0 || SyncSchedules == null)
                return;
            foreach (SyncScheduleEntry e in SyncSchedules)
            {
                if (e?.Recurrence != null && ids.Contains(e.Id))
                    apply(e.Recurrence);
            }
        }

        /// <summary>
        /// Builds a new list from each "Schedule" child and assigns SyncSchedules only after every
        /// element is read. An exception part-way keeps the previous list, but the three legacy id
        /// sets have already been cleared and partly refilled.
        /// </summary>
        void SetSyncSchedulesFromXml(XElement schedulesElement)
        {
            try
            {
                List<SyncScheduleEntry> entries = new List<SyncScheduleEntry>();
                // Cleared so ids recorded by an earlier load cannot mark entries of this load.
                _legacyPriorityEnabledIds.Clear();
                _legacyPrioritySeverityIds.Clear();
                _legacyPriorityCveIds.Clear();

                foreach (XElement element in schedulesElement.Elements("Schedule"))
                {
                    // A missing name becomes "Default schedule". Names over 64 characters are
                    // logged and cut to the first 64, so a 70-character name loses its last 6.
                    string name = (string)element.Attribute("name") ?? "Default schedule";
                    if (name.Length > 64)
                    {
                        _log?.LogWarning(string.Format(
                            "Schedule name '{0}' exceeds the {1} character limit and was truncated on load.",
                            name, 64));
                        name = name.Substring(0, 64);
                    }

                    // Each attribute has its own fallback. A missing or invalid id gets a new
                    // random Guid every time it is read, "enabled" defaults to true, and
                    // run-missed defaults to false. Overlap is parsed case-insensitively, and
                    // IsDefined rejects numeric strings such as "99" that Enum.TryParse accepts,
                    // falling back to Wait. Duplicate ids are not checked.
                    SyncScheduleEntry entry = new SyncScheduleEntry
                    {
                        Id = Guid.TryParse((string)element.Attribute("id"), out Guid id) ? id : Guid.NewGuid(),
                        Name = name,
                        Enabled = bool.TryParse((string)element.Attribute("enabled"), out bool enabled) ? enabled : true,
                        RunMissedOnStartup = bool.TryParse((string)element.Attribute("runmissedsynconstartup"), out bool miss) && miss,
                        OverlapBehavior = Enum.TryParse((string)element.Attribute("overlap"), true, out ScheduleOverlapBehavior behavior)
                            && Enum.IsDefined(typeof(ScheduleOverlapBehavior), behavior) ? behavior : ScheduleOverlapBehavior.Wait,
                        Recurrence = ReadSyncScheduleModelFromXml(element),
                        Scope = ReadSyncScopeFromXml(element.Element("Scope")),
                    };
                    // Each priority attribute is tracked separately, so a schedule that has the
                    // severity attribute but lacks the CVE one is queued only for CVE migration.
                    if (element.Attribute("enablesyncpriority") == null) _legacyPriorityEnabledIds.Add(entry.Id);
                    if (element.Attribute("syncpriorityminimumseverity") == null) _legacyPrioritySeverityIds.Add(entry.Id);
                    if (element.Attribute("syncpriorityminimumcvecount") == null) _legacyPriorityCveIds.Add(entry.Id);
                    entries.Add(entry);
                }

                SyncSchedules = entries;
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting SyncSchedules from XML: " + ex.Message);
            }
        }

        /// <summary>
        /// Reads the recurrence from the same Schedule element. Each field is assigned only when
        /// its attribute parses, so failures keep SyncScheduleModel's defaults. Unlike
        /// SetScheduleFromXml, nothing here clamps the hourly interval or the date.
        /// </summary>
        SyncScheduleModel ReadSyncScheduleModelFromXml(XElement scheduleElement)
        {
            SyncScheduleModel model = new SyncScheduleModel
            {
                RunMissedSyncOnStartup = bool.TryParse((string)scheduleElement.Attribute("runmissedsynconstartup"), out bool miss) && miss,
            };

            string methodString = (string)scheduleElement.Attribute("method");
            // A missing method reads as Never. This Enum.TryParse overload is case-sensitive and
            // accepts numeric strings, and on failure ScheduleType keeps its default.
            if (methodString == null) methodString = Enums.SyncScheduleType.Never.ToString();
            string strValue = methodString;
            if (Enum.TryParse(strValue, out Enums.SyncScheduleType method))
                model.ScheduleType = method;

            if (int.TryParse((string)scheduleElement.Attribute("hourlyinterval"), out int hourlyInterval))
                model.HourlyInterval = hourlyInterval;

            if (Enum.TryParse((string)scheduleElement.Attribute("day"), out DayOfWeek day))
                model.ScheduleDay = day;

            if (int.TryParse((string)scheduleElement.Attribute("date"), out int date))
                model.ScheduleDate = date;

            if (int.TryParse((string)scheduleElement.Attribute("rank"), out int rank))
                model.ScheduleRank = rank;

            // The offset is read only when "addoffset" parses, and an invalid offset then becomes
            // 0 rather than keeping the default.
            if (bool.TryParse((string)scheduleElement.Attribute("addoffset"), out bool addOffset))
            {
                model.AddOffsetDay = addOffset;
                model.OffsetDay = int.TryParse((string)scheduleElement.Attribute("offset"), out int offset) ? offset : 0;
            }

            string strTime = (string)scheduleElement.Attribute("time");
            // With no "time" attribute, the element's text is used. XElement.Value joins the text
            // of all descendants, including any inside Scope.
            if (string.IsNullOrWhiteSpace(strTime))
                strTime = scheduleElement.Value;
            model.ScheduleTime = GetTime(ref strTime);

            model.RunMissedSyncOnStartup = model.RunMissedSyncOnStartup || RunMissedOnStartupFromEntry(scheduleElement);

            if (bool.TryParse((string)scheduleElement.Attribute("enablesyncpriority"), out bool enableSyncPriority))
                model.EnableSyncPriority = enableSyncPriority;
            // Severity names match case-insensitively.
            if (Enum.TryParse((string)scheduleElement.Attribute("syncpriorityminimumseverity"), true, out Enums.WsusSecurityRating severity))
                model.SyncPriorityMinimumSeverity = severity;
            // Parsed with the invariant culture, and negative counts are rejected, so "-1" leaves
            // the model's default.
            if (int.TryParse((string)scheduleElement.Attribute("syncpriorityminimumcvecount"), NumberStyles.Integer,
                    CultureInfo.InvariantCulture, out int minCve) && minCve >= 0)
                model.SyncPriorityMinimumCveCount = minCve;

            return model;
        }

        /// <summary>
        /// Each of the three attributes is read on its own, and an unparsable or missing one keeps
        /// the current value.
        /// </summary>
        void SetSyncReportFromXml(XElement reportElement)
        {
            try
            {
                if (Enum.TryParse((string)reportElement.Attribute("mode"), out SyncReportMode mode))
                    SyncReportMode = mode;
                if (TimeSpan.TryParse((string)reportElement.Attribute("dailytime"), CultureInfo.InvariantCulture, out TimeSpan time))
                    SyncReportDailyTime = time;
                // AssumeUniversal treats a timestamp with no offset as UTC. AdjustToUniversal
                // converts one that has an offset, so a value marked +02:00 is stored two hours
                // earlier, with Kind Utc.
                if (DateTime.TryParse((string)reportElement.Attribute("lastdigestutc"), CultureInfo.InvariantCulture,
                        DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime lastDigest))
                    SyncReportLastDigestUtc = lastDigest;
            }
            catch (Exception ex)
            {
                _log?.LogError("An error occurred while setting SyncReport from XML: " + ex.Message);
            }
        }

        /// <summary>Reads the schedule entry's run-missed flag; a missing or invalid attribute reads as false.</summary>
        static bool RunMissedOnStartupFromEntry(XElement scheduleElement)
        {
            return bool.TryParse((string)scheduleElement.Attribute("runmissedsynconstartup"), out bool entryMiss) && entryMiss;
        }

        /// <summary>
        /// No Scope element means a full scope. Otherwise the scope starts from new SyncScope(), so
        /// absent attributes take that type's defaults rather than those of SyncScope.Full.
        /// </summary>
        SyncScope ReadSyncScopeFromXml(XElement scopeElement)
        {
            if (scopeElement == null) return SyncScope.Full;

            SyncScope scope = new SyncScope();

            if (Enum.TryParse((string)scopeElement.Attribute("targets"), out PublishTargets targets))
                scope.Targets = targets;

            if (Enum.TryParse((string)scopeElement.Attribute("sources"), out SyncSourceFilter sources))
                scope.Sources = sources;
            scope.IntuneTenantIds = SplitIdList((string)scopeElement.Attribute("intunetenantids"));
            // TryParse sets priorityOnly to false on failure, so a missing or invalid attribute
            // disables priority-only.
            bool.TryParse((string)scopeElement.Attribute("priorityonly"), out bool priorityOnly);
            scope.PriorityOnly = priorityOnly;

            return scope;
        }

        /// <summary>
        /// Null or blank input gives an empty list, never null. Empty segments are dropped before
        /// trimming, so "a;;b" yields [a, b], but "a; ;b" keeps a blank middle item as "".
        /// </summary>
        static List<string> SplitIdList(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return new List<string>();
            return value.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                        .Select(item => item.Trim())
                        .ToList();
        }

        /// <summary>
        /// Ensures SyncSchedules has at least one entry. Handles configs upgraded from before
        /// multi-schedule support, where only the legacy flat schedule properties were populated.
        /// </summary>
        void EnsureSyncSchedulesFromLegacy()
        {
            // Any non-empty list is left as it is, whatever its entries contain.
            if (SyncSchedules != null && SyncSchedules.Count > 0)
                return;

            SyncSchedules = new List<SyncScheduleEntry>
            {
                CreateSyncScheduleEntryFromLegacy()
            };
        }

        /// <summary>
        /// Builds an entry whose recurrence copies the flat properties. It uses the fixed
        /// LegacyDefaultId, so repeated calls produce the same id. Enabled is false exactly when
        /// ScheduleMethod is Never, and the scope is always full.
        /// </summary>
        SyncScheduleEntry CreateSyncScheduleEntryFromLegacy()
        {
            return new SyncScheduleEntry
            {
                Id = SyncScheduleEntry.LegacyDefaultId,
                Name = "Default schedule",
                Enabled = ScheduleMethod != Enums.SyncScheduleType.Never,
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

        /// <summary>
        /// Applies only when exactly one entry exists, and overwrites its enabled flag, run-missed
        /// flag and recurrence with the flat properties. Id, Name, OverlapBehavior and a non-null
        /// Scope are kept.
        /// </summary>
        void SyncSingleScheduleEntryFromLegacy()
        {
            if (SyncSchedules == null || SyncSchedules.Count != 1)
                return;

            SyncScheduleEntry entry = SyncSchedules[0];
            SyncScheduleEntry fromLegacy = CreateSyncScheduleEntryFromLegacy();

            entry.Enabled = fromLegacy.Enabled;
            entry.RunMissedOnStartup = fromLegacy.RunMissedOnStartup;

            // A flat Never disables the entry through Enabled but keeps its own type. For example,
            // after a Weekly entry is mirrored and the flat method is then set to Never, the entry
            // stays Weekly with Enabled false.
            if (ScheduleMethod == Enums.SyncScheduleType.Never && entry.Recurrence != null)
                fromLegacy.Recurrence.ScheduleType = entry.Recurrence.ScheduleType;

            if (entry.Recurrence != null)
            {
                // Priority settings are taken from the entry, not from the flat properties, so
                // they survive the overwrite.
                fromLegacy.Recurrence.EnableSyncPriority = entry.Recurrence.EnableSyncPriority;
                fromLegacy.Recurrence.SyncPriorityMinimumSeverity = entry.Recurrence.SyncPriorityMinimumSeverity;
                fromLegacy.Recurrence.SyncPriorityMinimumCveCount = entry.Recurrence.SyncPriorityMinimumCveCount;
            }

            // The whole recurrence is replaced, so LaunchConfigManagerSupSync and the timing
            // fields come from the flat properties.
            entry.Recurrence = fromLegacy.Recurrence;
            entry.Scope = entry.Scope ?? SyncScope.Full;
        }

        /// <summary>
        /// The reverse of SyncSingleScheduleEntryFromLegacy. A null or empty list, or a first entry
        /// without a recurrence, leaves the flat properties untouched.
        /// </summary>
        void MirrorLegacyScheduleFromFirstEntry()
        {
            SyncScheduleEntry entry = SyncSchedules?.FirstOrDefault();
            SyncScheduleModel model = entry?.Recurrence;
            if (model == null)
                return;

            // A disabled entry is written as Never, which SyncSingleScheduleEntryFromLegacy turns
            // back into Enabled false while keeping the entry's type.
            ScheduleMethod = entry.Enabled ? model.ScheduleType : Enums.SyncScheduleType.Never;
            HourlyInterval = model.HourlyInterval;
            ScheduleTime = model.ScheduleTime;
            ScheduleDay = model.ScheduleDay;
            ScheduleDate = model.ScheduleDate;
            ScheduleRank = model.ScheduleRank;
            AddOffsetDay = model.AddOffsetDay;
            OffsetDay = model.OffsetDay;
            // Priority fields and LaunchConfigManagerSupSync are not copied back.
            RunMissedSyncOnStartup = entry.RunMissedOnStartup;
        }

        void SetEnableWsusUpdates(XElement currentElement)
        {
            try
            {
                // Convert.ToBoolean accepts "true" or "false" in any case. Other text throws
                // FormatException, which is logged, and the earlier value stays.
                EnableWsusUpdates = Convert.ToBoolean(currentElement.Value);
            }
            catch (Exception ex) { _log?.LogError("An error occurred while setting EnableWsusUpdates: " + ex.Message); }
        }

        /// <summary>
        /// Turns each child element into a SearchPattern. Text and comment nodes are skipped. Each
        /// pattern is handed to SplitDualBinaryProduct with UpdatableApplications rather than added
        /// directly. Existing list items are not cleared first.
        /// </summary>
        void SetUpdatableApplicationsFromXml(XElement searchPatternsNode)
        {
            try
            {
                foreach (XNode node in searchPatternsNode.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        SearchPattern pattern = null;
                        try
                        {
                            pattern = new SearchPattern((XElement)node);
                            if (pattern != null)
                            {
                                List<SearchPattern> applications = UpdatableApplications;
                                SplitDualBinaryProduct(pattern, ref applications);
                            }
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while creating a SearchPattern for WSUS updates: " + ex.Message); }
                    }
                }
            }
            catch (Exception ex) { _log?.LogError("An error occurred while getting Search Pattern from XML: " + ex.Message); }
        }

        /// <summary>
        /// Like SetUpdatableApplicationsFromXml, but each pattern is appended as it is to
        /// CustomUpdatableApplications, without going through SplitDualBinaryProduct.
        /// </summary>
        void SetCustomUpdatableApplicationsFromXml(XElement searchPatternsNode)
        {
            try
            {
                foreach (XNode node in searchPatternsNode.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        SearchPattern pattern = null;
                        try
                        {
                            pattern = new SearchPattern((XElement)node);
                            if (pattern != null)
                                CustomUpdatableApplications.Add(pattern);
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while creating a SearchPattern for custom WSUS updates: " + ex.Message); }
                    }
                }
            }
            catch (Exception ex) { _log?.LogError("An error occurred while getting Search Pattern from XML: " + ex.Message); }
        }

        /// <summary>
        /// Loads InstallableApplications the same way as UpdatableApplications, passing each
        /// pattern through SplitDualBinaryProduct. A bad element is logged and skipped.
        /// </summary>
        void SetInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (XNode node in packagesNode.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        SearchPattern pattern = null;
                        try
                        {
                            pattern = new SearchPattern((XElement)node);
                            if (pattern != null)
                            {
                                List<SearchPattern> applications = InstallableApplications;
                                SplitDualBinaryProduct(pattern, ref applications);
                            }
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while creating a SearchPattern for ConfigMgr applications: " + ex.Message); }
                    }
                }
            }
            catch (Exception ex) { _log?.LogError("An error occurred while getting Search Pattern from XML: " + ex.Message); }
        }

        /// <summary>
        /// Appends each pattern directly to CustomInstallableApplications. A bad element is logged
        /// and skipped, and existing entries are kept.
        /// </summary>
        void SetCustomInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (XNode node in packagesNode.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        SearchPattern pattern = null;
                        try
                        {
                            pattern = new SearchPattern((XElement)node);
                            if (pattern != null)
                                CustomInstallableApplications.Add(pattern);
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while creating a SearchPattern for custom ConfigMgr applications: " + ex.Message); }
                    }
                }
            }
            catch (Exception ex) { _log?.LogError("An error occurred while getting Search Pattern from XML: " + ex.Message); }
        }

        /// <summary>
        /// Appends each pattern directly to WinGetInstallableApplications, with the same
        /// per-element error handling as the other loaders.
        /// </summary>
        void SetWinGetInstallableApplicationsFromXml(XElement packagesNode)
        {
            try
            {
                foreach (XNode node in packagesNode.Nodes())
                {
                    if (node.NodeType == XmlNodeType.Element)
                    {
                        SearchPattern pattern = null;
                        try
                        {
                            pattern = new SearchPattern((XElement)node);
                            if (pattern != null)
                                WinGetInstallableApplications.Add(pattern);
                        }
                        catch (Exception ex) { _log?.LogError("An error occurred while creating a SearchPattern for WinGet ConfigMgr applications: " + ex.Message); }
                    }
                }
            }
            catch (Exception ex) { _log?.LogError("An error occurred while getting Search Pattern from XML: " + ex.Message); }
        }
        #endregion
    }
}
