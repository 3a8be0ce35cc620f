/*
 * Reads the vendor-option children of a settings element into a RightClickOptions object, and
 * writes the legacy schedule, the sync-schedule list and the sync-report sections through an
 * XmlWriter. It also parses and formats schedule times and days, encrypts and decrypts stored
 * secrets through _cryptoProvider, and tries backed-up settings files to recover a timestamp
 * server URL. Secret decryption shares instance state with loading: _throwOnLoadFailure decides
 * between throwing and blanking, and _droppedSecretCount and _unreadableSecretCount tally
 * discarded secrets. The XML writers expect the caller to have opened an enclosing element, and
 * each writes one complete child element.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using velveren.Logger.Extensions;
using evlaDex.Shared.Enums;
using AlroRex.Reporting;
using CylaTra;
using TordeNia;
using static PelbeFen.Enums;

namespace AlroRex.Settings;

/// <summary>
///     CoreSettings will load or create the configuration for the RallaTix - Worker module.
/// </summary>
public partial class CoreSettings : evlaDex.Shared.Models.Model<CoreSettings>
{
    /// <summary>
    /// Walks only the direct children of currentElement and matches them by local name, so
    /// namespace prefixes do not matter. Names not listed here are skipped silently, and options
    /// that never appear keep whatever a new RightClickOptions holds. For a repeated scalar element
    /// the last one wins, while list options accumulate. Conversion errors from Convert or
    /// Enum.Parse are not caught here and reach the caller.
    /// </summary>
    private RightClickOptions ReadVendorOptions(XElement currentElement)
    {
        var rightClickOptions = new RightClickOptions();

        foreach (var vendorOption in currentElement.Elements())
        {
            switch (vendorOption.Name.LocalName ?? "")
            {
                case "EnableInstallBehavior":
                    // Convert.ToBoolean on a string accepts "true" or "false" in any letter case;
                    // any other text throws a FormatException out of this method.
                    rightClickOptions.EnableInstallBehavior = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "EstimatedRuntime":
                    rightClickOptions.EstimatedRuntime = Convert.ToInt32(vendorOption.Value);
                    break;
                case "AllowUserInteraction":
                    rightClickOptions.ConfigMgrAllowUserInteraction = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InstallationBehavior":
                    // Enum.Parse accepts either a member name or a numeric string, which is then
                    // converted to int and cast back. Both "2" and the matching member name
                    // therefore work, and parsing is case-sensitive.
                    rightClickOptions.AppInstallBehavior = (ScriptRunnerEnums.InstallationBehavior)
                                                           Convert.ToInt32(Enum.Parse(
                                                               typeof(ScriptRunnerEnums.InstallationBehavior),
                                                               vendorOption.Value));
                    break;
                case "LogonRequirement":
                    rightClickOptions.ConfigMgrAppLogonRequirement = (LogonRequirement)
                                                                     Convert.ToInt32(Enum.Parse(
                                                                         typeof(LogonRequirement),
                                                                         vendorOption.Value));
                    break;
                case "ProgramVisibility":
                    rightClickOptions.ConfigMgrAppProgramVisibility = (ProgramVisibility)
                                                                      Convert.ToInt32(Enum.Parse(
                                                                          typeof(ProgramVisibility),
                                                                          vendorOption.Value));
                    break;
                case "RestartBehavior":
                    rightClickOptions.ConfigMgrAppRestartBehavior = (RestartBehavior)
                                                                    Convert.ToInt32(Enum.Parse(
                                                                        typeof(RestartBehavior),
                                                                        vendorOption.Value));
                    break;
                case "InheritRestartBehavior":
                    rightClickOptions.InheritRestartBehavior = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritInstallationBehavior":
                    rightClickOptions.InheritInstallationBehavior = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritLogonRequirement":
                    rightClickOptions.InheritLogonRequirement = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritProgramVisibility":
                    rightClickOptions.InheritProgramVisibility = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritUserInteraction":
                    rightClickOptions.InheritUserInteraction = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritMaxRuntime":
                    rightClickOptions.InheritMaxRuntime = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "InheritEstimatedRuntime":
                    rightClickOptions.InheritEstimatedRuntime = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "ExcludedFromAutoEnroll":
                    rightClickOptions.ExcludedFromAutoEnroll = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "IsDisableSelfUpdaterEnabled":
                    rightClickOptions.IsDisableSelfUpdaterEnabled = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "IsDeleteShortCutEnabled":
                    rightClickOptions.IsDeleteShortCutEnabled = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "BlockingProcessManagementPolicy":
                    rightClickOptions.BlockingProcessManagementPolicy =
                        SearchPattern.GetBlockingProcessManagementPolicy(vendorOption, true);
                    break;
                case "IsLoggingEnabled":
                    // The logging entries write into the nested LoggingOptions object of the new
                    // RightClickOptions rather than into top-level properties.
                    rightClickOptions.LoggingOptions.EnableLogging = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "LoggingFolder":
                    rightClickOptions.LoggingOptions.LoggingFolder = vendorOption.Value;
                    break;
                case "PrefixInstallLog":
                    rightClickOptions.LoggingOptions.PrefixInstallLog = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "VerboseLogging":
                    rightClickOptions.LoggingOptions.VerboseLogging = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "FailedInstallLogFolder":
                    rightClickOptions.LoggingOptions.FailedInstallationsLogsFolder = vendorOption.Value;
                    break;
                case "MaxRuntime":
                    rightClickOptions.MaxRuntime = Convert.ToInt32(vendorOption.Value);
                    break;
                case "MetaData":
                    rightClickOptions.MetaData = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "SccmFolder":
                    rightClickOptions.SccmFolder = vendorOption.Value;
                    break;
                case "IntuneAssignments":
                    // List-valued options use AddRange, so two IntuneAssignments elements add both
                    // sets of entries instead of replacing the first.
                    rightClickOptions.IntuneAssignments.Items
                        .AddRange(SearchPattern.GetIntuneAssignments(vendorOption));
                    break;
                case "IntuneCategoryIDs":
                    rightClickOptions.IntuneCategoryIDs
                        .AddRange(SearchPattern.GetCategories(vendorOption));
                    break;
                case "IntuneAppEspIDs":
                    rightClickOptions.IntuneAppEspIDs.AddRange(SearchPattern.GetAppEspIDs(vendorOption));
                    break;
                case "IntuneRoleScopeTagIDs":
                    rightClickOptions.IntuneAppRoleScopeTagIds.AddRange(SearchPattern.GetRoleScopeTagIDs(vendorOption));
                    break;
                case "IntuneNamingConvention":
                    rightClickOptions.IntuneNamingConvention = vendorOption.Value;
                    break;
                case "InheritIntuneNamingConvention":
                    // bool.Parse accepts the same "true" and "false" text as Convert.ToBoolean,
                    // and it also throws on any other value.
                    rightClickOptions.InheritIntuneNamingConvention = bool.Parse(vendorOption.Value);
                    break;
                case "SccmAdminCategories":
                    rightClickOptions.SccmAdminCategories
                        .AddRange(SearchPattern.GetCategories(vendorOption));
                    break;
                case "SccmUserCategories":
                    rightClickOptions.SccmUserCategories.AddRange(SearchPattern.GetCategories(vendorOption));
                    break;
                case "SccmAppUpdateMode":
                    rightClickOptions.SccmAppUpdateMode =
                        (UpdateMode)Convert.ToInt32(
                            Enum.Parse(typeof(UpdateMode), vendorOption.Value));
                    break;
                case "EnableSccmAppRetention":
                    rightClickOptions.EnableSccmAppRetention = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "AppRetentionRange":
                    rightClickOptions.SccmAppRetentionRange = Convert.ToInt32(vendorOption.Value);
                    break;
                case "RemoveAdminCategoriesFromRetainedApps":
                    rightClickOptions.SccmAppRetentionRemoveAdminCategories = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "AppRetentionDeleteDeployments":
                    rightClickOptions.SccmAppRetentionDeleteDeployments = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "SccmAppUpgradeDelay":
                    // Non-numeric text throws here, before the clamp runs.
                    var upgradeDelay = Convert.ToInt32(vendorOption.Value);
                    // Clamps the delay to the range 0 to 32. For example, "-5" gives 0, "40" gives
                    // 32 and "10" stays 10.
                    rightClickOptions.SccmAppUpgradeDelay = Math.Min(32, Math.Max(0, upgradeDelay));
                    break;
                case "SccmRoleScopeTagIDs":
                    rightClickOptions.SccmRoleScopeTagIDs.AddRange(SearchPattern.GetRoleScopeTagIDs(vendorOption));
                    break;
                case "SccmEnforceRoleScopeTags":
                    rightClickOptions.SccmEnforceRoleScopeTags = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "EnforceIntuneAssignments":
                    rightClickOptions.EnforceIntuneAssignments = Convert.ToBoolean(vendorOption.Value);
                    break;
                case "ContentDistributionOverride":
                    // The override is replaced as a whole, so a later element of this name
                    // discards an earlier one.
                    rightClickOptions.DistributionOverride = SearchPattern.GetContentDistributionOverride(vendorOption);
                    break;
            }
        }

        return rightClickOptions;
    }

    /// <summary>
    /// Parses time with en-US rules whatever the machine culture is. If parsing fails for any
    /// reason, including null, it returns the DateTime.Now captured before the attempt. The ref
    /// argument is never changed. A time-only string such as "7:30 PM" yields today's date at
    /// 19:30.
    /// </summary>
    public static DateTime GetTime(ref string time)
    {
        var enUsCulture = new CultureInfo("en-US");
        var returnTime = DateTime.Now;
        try
        {
            returnTime = DateTime.Parse(time, enUsCulture);
        }
        catch
        {
        }

        return returnTime;
    }

    /// <summary>
    /// Normalizes the casing of day and writes it back through ref, so "monday" becomes "Monday"
    /// for the caller and maps to DayOfWeek.Monday. Enum.IsDefined with a string checks names only,
    /// so a numeric "3" falls through to the Friday default. Unrecognized names also get Friday.
    /// </summary>
    public static DayOfWeek GetDay(ref string day)
    {
        var returnDay = DayOfWeek.Friday;
        try
        {
            // An empty string makes Substring throw and null throws as well. Both are swallowed
            // and return Friday with day left unchanged.
            day = day.Substring(0, 1).ToUpper() + day.Substring(1).ToLower();
            if (Enum.IsDefined(typeof(DayOfWeek), day))
                returnDay = (DayOfWeek)Convert.ToInt32(Enum.Parse(typeof(DayOfWeek), day));
        }
        catch
        {
        }

        return returnDay;
    }

    /// <summary>
    ///     Backup the settings file to the configured backup folder.
    /// </summary>
    /// <param name="sourceFilename"> The source FileName. </param>
    /// <param name="destinationFilename"> The destination FileName. </param>
    public void CopySettings(string sourceFilename, string destinationFilename)
    {
        // Overwrites any existing destination file. Failures are only logged and never rethrown,
        // so a caller cannot tell whether the copy succeeded.
        try
        {
            var fileInfo = new FileInfo(sourceFilename);
            fileInfo.CopyTo(destinationFilename, true);
            _log?.LogDebug("Settings copied to " + destinationFilename);
        }
        catch (Exception err)
        {
            _log?.LogError(
                "An error occurred while copying the settings file to the backup folder: " + err.Message);
        }
    }

    // Schedule ----------------------------------------------------------------------------------------

    private void WriteXmlFormattedSchedule(ref XmlWriter writer)
    {
        // A property cannot be passed by ref, so ScheduleTime is copied to a local, passed to
        // GetUsFormattedTime, and then assigned back.
        string FormattedScheduleTime()
        {
            var time = ScheduleTime;
            var formatted = GetUsFormattedTime(ref time);
            ScheduleTime = time;
            return formatted;
        }

        // The element carries the method and its parameters as attributes, and the time or
        // interval as text content. Never writes no text.
        writer.WriteStartElement("Schedule");

        // Written outside the try block, so this attribute is present even when formatting the
        // rest fails.
        writer.WriteAttributeString("runmissedsynconstartup", RunMissedSyncOnStartup.ToString());

        // Errors inside the switch are logged instead of thrown, and WriteEndElement below still
        // runs to close the element.
        try
        {
            // A SyncScheduleType value not listed here yields a Schedule element carrying only the
            // runmissedsynconstartup attribute.
            switch (ScheduleMethod)
            {
                case SyncScheduleType.Never:
                    writer.WriteAttributeString("method", "Never");
                    break;
                case SyncScheduleType.Daily:
                    writer.WriteAttributeString("method", "Daily");
                    writer.WriteValue(FormattedScheduleTime());
                    break;
                case SyncScheduleType.Hourly:
                    writer.WriteAttributeString("method", "Hourly");
                    // Hourly stores the interval as the text content instead of a time.
                    writer.WriteValue(HourlyInterval.ToString());
                    break;
                case SyncScheduleType.Monthly:
                    writer.WriteAttributeString("method", "Monthly");
                    writer.WriteAttributeString("date", ScheduleDate.ToString());
                    writer.WriteValue(FormattedScheduleTime());
                    break;
                case SyncScheduleType.Weekly:
                    writer.WriteAttributeString("method", "Weekly");
                    writer.WriteAttributeString("day", ScheduleDay.ToString());
                    writer.WriteValue(FormattedScheduleTime());
                    break;
                case SyncScheduleType.DayOfTheNthWeek:
                    // Every attribute must be written before WriteValue, because an XmlWriter
                    // cannot add attributes to an element after its content has started.
                    writer.WriteAttributeString("method", "DayOfTheNthWeek");
                    writer.WriteAttributeString("rank", ScheduleRank.ToString());
                    writer.WriteAttributeString("day", ScheduleDay.ToString());
                    writer.WriteAttributeString("addoffset", AddOffsetDay.ToString());
                    writer.WriteAttributeString("offset", OffsetDay.ToString());
                    writer.WriteValue(FormattedScheduleTime());
                    break;
                case SyncScheduleType.LastWeekDayOfTheMonth:
                    writer.WriteAttributeString("method", "LastWeekDayOfTheMonth");
                    writer.WriteAttributeString("day", ScheduleDay.ToString());
                    writer.WriteValue(FormattedScheduleTime());
                    break;
                case SyncScheduleType.LastDayOfTheMonth:
                    writer.WriteAttributeString("method", "LastDayOfTheMonth");
                    writer.WriteValue(FormattedScheduleTime());
                    break;
            }
        }
        catch (Exception err)
        {
            _log?.LogError("An error occurred while formatted date as XML: " + err.Message);
        }

        writer.WriteEndElement();
    }

    /// <summary>
    /// Writes one Schedule child per entry and writes every recurrence field whatever the method.
    /// This differs from WriteXmlFormattedSchedule, which writes only the fields the chosen method
    /// uses. A null SyncSchedules list gives an empty SyncSchedules element. A null Recurrence
    /// falls back to a new SyncScheduleModel's values, and a null Scope falls back to
    /// SyncScope.Full.
    /// </summary>
    private void WriteXmlFormattedSyncSchedules(ref XmlWriter writer)
    {
        try
        {
            writer.WriteStartElement("SyncSchedules");

            foreach (var schedule in SyncSchedules ?? new List<SyncScheduleEntry>())
            {
                var recurrence = schedule.Recurrence ?? new SyncScheduleModel();
                writer.WriteStartElement("Schedule");
                writer.WriteAttributeString("id", schedule.Id.ToString());
                writer.WriteAttributeString("name", schedule.Name ?? string.Empty);
                writer.WriteAttributeString("enabled", schedule.Enabled.ToString());
                writer.WriteAttributeString("runmissedsynconstartup", schedule.RunMissedOnStartup.ToString());
                writer.WriteAttributeString("overlap", schedule.OverlapBehavior.ToString());
                writer.WriteAttributeString("method", recurrence.ScheduleType.ToString());
                writer.WriteAttributeString("hourlyinterval", recurrence.HourlyInterval.ToString());
                writer.WriteAttributeString("day", recurrence.ScheduleDay.ToString());
                writer.WriteAttributeString("date", recurrence.ScheduleDate.ToString());
                writer.WriteAttributeString("rank", recurrence.ScheduleRank.ToString());
                writer.WriteAttributeString("addoffset", recurrence.AddOffsetDay.ToString());
                writer.WriteAttributeString("offset", recurrence.OffsetDay.ToString());
                writer.WriteAttributeString("time",
                    recurrence.ScheduleTime.ToString("o", CultureInfo.InvariantCulture));
                writer.WriteAttributeString("enablesyncpriority", recurrence.EnableSyncPriority.ToString());
                writer.WriteAttributeString("syncpriorityminimumseverity", recurrence.SyncPriorityMinimumSeverity.ToString());
                writer.WriteAttributeString("syncpriorityminimumcvecount", recurrence.SyncPriorityMinimumCveCount.ToString(CultureInfo.InvariantCulture));
                // Nests a Scope element inside the current Schedule before it is closed.
                WriteXmlFormattedSyncScope(ref writer, schedule.Scope ?? SyncScope.Full);
                writer.WriteEndElement();
            }

            writer.WriteEndElement();
        }
        catch (Exception err)
        {
            // Errors are logged and not rethrown, so the method returns normally even if it
            // stopped partway through the list.
            _log?.LogError("An error occurred while writing SyncSchedules as XML: " + err.Message);
        }
    }

    /// <summary>
    /// Writes the scope as one element with four attributes. The tenant IDs are flattened into a
    /// single ';'-separated attribute by JoinIdList.
    /// </summary>
    private void WriteXmlFormattedSyncScope(ref XmlWriter writer, SyncScope scope)
    {
        writer.WriteStartElement("Scope");
        writer.WriteAttributeString("targets", scope.Targets.ToString());
        writer.WriteAttributeString("sources", scope.Sources.ToString());
        writer.WriteAttributeString("intunetenantids", JoinIdList(scope.IntuneTenantIds));
        writer.WriteAttributeString("priorityonly", scope.PriorityOnly.ToString());
        writer.WriteEndElement();
    }

    /// <summary>
    /// Unlike the other writers, this method has no try block, so writer exceptions reach the
    /// caller.
    /// </summary>
    private void WriteXmlFormattedSyncReport(XmlWriter writer)
    {
        writer.WriteStartElement("SyncReport");
        writer.WriteAttributeString("mode", SyncReportMode.ToString());
        // The invariant "c" format fixes the text of the daily time regardless of the machine
        // culture.
        writer.WriteAttributeString("dailytime", SyncReportDailyTime.ToString("c", CultureInfo.InvariantCulture));

        // The lastdigestutc attribute is omitted when no digest time is set. ToUniversalTime
        // leaves a Utc value as it is and converts Local or Unspecified values from local time.
        if (SyncReportLastDigestUtc.HasValue)
        {
            writer.WriteAttributeString("lastdigestutc",
                SyncReportLastDigestUtc.Value.ToUniversalTime().ToString("o", CultureInfo.InvariantCulture));
        }

        writer.WriteEndElement();
    }

    /// <summary>
    /// A null sequence gives an empty string. Otherwise null, empty and whitespace entries are
    /// dropped before joining, so { "a", " ", null, "b" } becomes "a;b".
    /// </summary>
    private static string JoinIdList(IEnumerable<string> values)
    {
        return values == null
            ? string.Empty
            : string.Join(";", values.Where(value => !string.IsNullOrWhiteSpace(value)));
    }

    /// <summary>
    /// Uses "h:m tt" with en-US, which pads neither field: 07:05 becomes "7:5 AM" and 14:30 becomes
    /// "2:30 PM". The fallback "07:00 AM" is returned only if formatting throws. The ref argument
    /// is not modified.
    /// </summary>
    private string GetUsFormattedTime(ref DateTime time)
    {
        var returnString = "07:00 AM";
        try
        {
            returnString = time.ToString("h:m tt", CultureInfo.CreateSpecificCulture("en-US"));
        }
        catch (Exception err)
        {
            _log?.LogError("An error occurred while formatted time as US format: " + err.Message);
        }

        return returnString;
    }

    /// <summary>
    /// Classifies the caller by the class name found three frames up the stack. Frame 0 is this
    /// method, so the result depends on the exact call depth, and adding or removing a method in
    /// between changes which class is inspected. Names are compared case-insensitively.
    /// </summary>
    private CallingProcess GetCallingClassName()
    {
        var callingClassName = string.Empty;
        var st = new StackTrace();

        try
        {
            // A missing frame or a method without a ReflectedType throws here; the empty catch
            // swallows it and the method returns Other.
            callingClassName = st.GetFrame(3).GetMethod().ReflectedType.Name;

            if (string.Compare(callingClassName, "FrmSettings", true) == 0)
                return CallingProcess.User;
            if (string.Compare(callingClassName, "Worker", true) == 0) return CallingProcess.Service;
        }
        catch
        {
        }

        return CallingProcess.Other;
    }
    
    /// <summary>
    /// Maps a schedule type to a report label, and all four month-based variants collapse to
    /// "monthly". An undefined value is logged as a warning and returned as its enum ToString text,
    /// such as "42". Because this static method reads _log, _log is a static field.
    /// </summary>
    public static string GetScheduleMethodName(SyncScheduleType scheduleMethod)
    {
        var methodName = string.Empty;
        try
        {
            switch (scheduleMethod)
            {
                case SyncScheduleType.Never:
                    methodName = "disabled";
                    break;
                case SyncScheduleType.Daily:
                    methodName = "daily";
                    break;
                case SyncScheduleType.Hourly:
                    methodName = "hourly";
                    break;
                case SyncScheduleType.LastDayOfTheMonth:
                case SyncScheduleType.LastWeekDayOfTheMonth:
                case SyncScheduleType.DayOfTheNthWeek:
                case SyncScheduleType.Monthly:
                    methodName = "monthly";
                    break;
                case SyncScheduleType.Weekly:
                    methodName = "weekly";
                    break;
                default:
                    _log?.LogWarning($"Schedule method {scheduleMethod} is unknown and won't be reported.");
                    methodName = scheduleMethod.ToString();
                    break;
            }
        }
        catch
        {
        }

        return methodName;
    }

    /// <summary>
    /// Checks run in a fixed order. Without a provider the text passes through, with null becoming
    /// empty. When secrets were encrypted with foreign keys, every value is blanked. Otherwise the
    /// text is decrypted, and failures depend on _throwOnLoadFailure.
    /// </summary>
    private string DecryptPassword(string encryptedText)
    {
        if (_cryptoProvider == null)
        {
            return encryptedText ?? string.Empty;
        }

        if (_secretsEncryptedWithForeignKeys)
        {
            if (!string.IsNullOrEmpty(encryptedText))
            {
                // Only non-empty values are counted, so fields that were already blank do not
                // inflate the dropped-secret tally.
                _droppedSecretCount++;
            }

            return string.Empty;
        }

        string decrypted;

        try
        {
            decrypted = _cryptoProvider.Decrypt(encryptedText);
        }
        catch (Exception ex) when (!_throwOnLoadFailure && IsUnreadableCiphertext(ex))
        {
            _unreadableSecretCount++;
            _log?.LogError("A stored secret could not be decrypted, so it was read as empty and the rest of the " +
                           "setting that contains it was preserved. Re-enter the affected secret and save. " +
                           "Reason: " + ex.Message);
            return string.Empty;
        }

        // In strict mode a provider that returns empty text for non-empty input counts as a
        // failure rather than a blank secret.
        if (_throwOnLoadFailure && !string.IsNullOrEmpty(encryptedText) && string.IsNullOrEmpty(decrypted))
        {
            throw new InvalidDataException("An encrypted setting could not be decrypted.");
        }

        return decrypted;
    }

    /// <summary>
    /// Identifies failures that mean the ciphertext itself cannot be decrypted with the loaded key.
    /// Cross deployment ciphertext and corrupted ciphertext both fail here. An explicit key mismatch is
    /// deliberately excluded so operators can repair the key instead of losing the stored secret.
    /// </summary>
    private static bool IsUnreadableCiphertext(Exception ex)
    {
        // Checked first, so a key exception is never classed as unreadable even if it derives from
        // one of the types tested below.
        if (ex is SettingsCryptoKeyException)
        {
            return false;
        }

        return ex is FormatException
               || ex is System.Security.Cryptography.CryptographicException
               || ex is System.Text.DecoderFallbackException;
    }

    /// <summary>
    /// Mirrors DecryptPassword's handling when no provider is set: the text passes through, with
    /// null becoming empty. With a provider, the value is handed to Encrypt as-is, null included.
    /// </summary>
    private string EncryptPassword(string clearText)
    {
        if (_cryptoProvider == null)
        {
            return clearText ?? string.Empty;
        }

        return _cryptoProvider.Encrypt(clearText);
    }


    /// <summary>
    /// Searches the backup folder under the current directory for a settings file whose timestamp
    /// settings are usable, and copies them from the first match. If nothing matches, or an error
    /// occurs outside the per-file handlers, the hard-coded default URL is used. Both paths set
    /// _timestampServerUrlRestored. A missing backup folder makes GetFiles throw; the outer catch
    /// handles that and the defaults are applied.
    /// </summary>
    private void SetBackTimestampServerUrl()
    {
        try
        {
            _log?.LogInformation("Trying to restore the lost timestamp server URL.");

            var backupDirectory = new DirectoryInfo(Path.Combine(FileSystem.GetCurrentDirectory(), "backup"));

            var settingsFiles = new List<SettingsFile>();

            foreach (var file in backupDirectory.GetFiles("*.xml"))
            {
                try
                {
                    // A file whose SettingsFile construction throws is skipped with an information
                    // message, so one bad file does not stop the search.
                    settingsFiles.Add(new SettingsFile(file.FullName, file.LastWriteTime));
                }
                catch (Exception ex)
                {
                    _log?.LogInformation("Ignoring " + file.FullName + " when trying to set back the timestamp server URL. " +
                                         ex.Message);
                }
            }

            // The loop returns at the first match, so the order SettingsFile defines decides which
            // backup is used.
            settingsFiles.Sort();

            _log?.LogInformation($"{settingsFiles.Count} settings files in the backup folder.");

            for (var idx = 0; idx <= settingsFiles.Count - 1; idx++)
            {
                try
                {
                    // The backup is loaded in strict mode, which never saves, so inspecting it
                    // cannot rewrite the backup file; a file that fails to load is skipped below.
                    var oldSettings = new CoreSettings(settingsFiles[idx].Path, _cryptoProvider, throwOnLoadFailure: true);

                    // A backup qualifies if it uses the default server or names a URL. A backup
                    // with both unset is passed over.
                    if (oldSettings.UseDefaultTimestampServer ||
                        !string.IsNullOrEmpty(oldSettings.TimestampServerUrl))
                    {
                        _log?.LogInformation(settingsFiles[idx].Path +
                                             " contains valid timestamp server info");

                        UseDefaultTimestampServer = oldSettings.UseDefaultTimestampServer;
                        TimestampServerUrl = oldSettings.TimestampServerUrl;
                        _timestampServerUrlRestored = true;
                        return;
                    }
                }
                catch (Exception ex)
                {
                    _log?.LogWarning(settingsFiles[idx].Path + " will be ignored. " + ex.Message);
                }
            }
        }
        catch (Exception ex)
        {
            _log?.LogException("when setting back timestamp server URL", ex);
        }

        // Reached when no backup qualified or when the outer search failed.
        _log?.LogWarning(
            "We did not find any suitable settings for the timestamp server URL in the backup folder. We'll use the default values.");
        UseDefaultTimestampServer = true;
        TimestampServerUrl = "http://timestamp.digicert.com";
        _timestampServerUrlRestored = true;
    }
}
