/*
 * Part of the settings model that converts settings between XML and in-memory values, and that
 * handles stored secrets and the timestamp server setting. Vendor options are read from an
 * XElement subtree, one child element at a time. Schedules, saved sync schedules, their scopes and
 * report options are written through a shared XmlWriter. Secrets pass through the instance's
 * crypto provider, and the counters and strict-load flag shape what a failed decryption does.
 * These members share the instance's logger, and none of the calls here depend on a fixed order,
 * except that each writer method must be called while an enclosing element is open.
 */
#nullable disable

using velveren.Logger;
using velveren.Logger.Extensions;
using AlroRex.Crypto;
using TallaLin;
using PelbeFen;
using CylaTra;
using TordeNia;
using TordeNia.Intune;
using evlaDex.Shared.Enums;
using evlaDex.Shared.Models;
using System;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations.Schema;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net.Sockets;
using System.Reflection;
using System.Security.Cryptography;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using IO = System.IO;

namespace AlroRex.Settings
{
    public partial class CoreSettings : Model<CoreSettings>
    {
        /// <summary>
        /// Get the app right click options from the SCCM section.
        /// </summary>
        private RightClickOptions ReadVendorOptions(XElement currentElement)
        {
            // Options start from the type's defaults, so any child element that is missing leaves
            // its default in place.
            var options = new RightClickOptions();

            // Only direct children are visited, and unknown element names fall through the switch
            // and are ignored. A repeated scalar element overwrites the earlier value, while a
            // repeated list element appends again, so its entries accumulate.
            foreach (var element in currentElement.Elements())
            {
                // Matching uses the local name only, so a namespace prefix on an element does not
                // affect which case is chosen.
                switch (element.Name.LocalName ?? "")
                {
                    case "EnableInstallBehavior":
                        // Convert.ToBoolean accepts "true" or "false" in any letter case and
                        // throws FormatException for anything else. Nothing here catches it, so a
                        // bad value aborts the whole read.
                        options.EnableInstallBehavior = Convert.ToBoolean(element.Value);
                        break;
                    case "EstimatedRuntime":
                        options.EstimatedRuntime = Convert.ToInt32(element.Value);
                        break;
                    case "AllowUserInteraction":
                        options.ConfigMgrAllowUserInteraction = Convert.ToBoolean(element.Value);
                        break;
                    case "InstallationBehavior":
                        // Enum.Parse accepts either a member name or a numeric string, so both "2"
                        // and the name of the member with value 2 yield the same behavior. A value
                        // that is neither throws and is not caught here.
                        options.AppInstallBehavior =
                            (ScriptRunnerEnums.InstallationBehavior)Convert.ToInt32(
                                Enum.Parse(typeof(ScriptRunnerEnums.InstallationBehavior), element.Value));
                        break;
                    case "LogonRequirement":
                        options.ConfigMgrAppLogonRequirement = (Enums.LogonRequirement)Convert.ToInt32(
                            Enum.Parse(typeof(Enums.LogonRequirement), element.Value));
                        break;
                    case "ProgramVisibility":
                        options.ConfigMgrAppProgramVisibility = (Enums.ProgramVisibility)Convert.ToInt32(
                            Enum.Parse(typeof(Enums.ProgramVisibility), element.Value));
                        break;
                    case "RestartBehavior":
                        options.ConfigMgrAppRestartBehavior = (Enums.RestartBehavior)Convert.ToInt32(
                            Enum.Parse(typeof(Enums.RestartBehavior), element.Value));
                        break;
                    case "InheritRestartBehavior":
                        options.InheritRestartBehavior = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritInstallationBehavior":
                        options.InheritInstallationBehavior = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritLogonRequirement":
                        options.InheritLogonRequirement = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritProgramVisibility":
                        options.InheritProgramVisibility = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritUserInteraction":
                        options.InheritUserInteraction = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritMaxRuntime":
                        options.InheritMaxRuntime = Convert.ToBoolean(element.Value);
                        break;
                    case "InheritEstimatedRuntime":
                        options.InheritEstimatedRuntime = Convert.ToBoolean(element.Value);
                        break;
                    case "ExcludedFromAutoEnroll":
                        options.ExcludedFromAutoEnroll = Convert.ToBoolean(element.Value);
                        break;
                    case "IsDisableSelfUpdaterEnabled":
                        options.IsDisableSelfUpdaterEnabled = Convert.ToBoolean(element.Value);
                        break;
                    case "IsDeleteShortCutEnabled":
                        options.IsDeleteShortCutEnabled = Convert.ToBoolean(element.Value);
                        break;
                    case "BlockingProcessManagementPolicy":
                        // The subtree is handed to a helper that parses it, and the result
                        // replaces any earlier policy rather than merging with it.
                        options.BlockingProcessManagementPolicy = SearchPattern.GetBlockingProcessManagementPolicy(element, true);
                        break;
                    case "IsLoggingEnabled":
                        options.LoggingOptions.EnableLogging = Convert.ToBoolean(element.Value);
                        break;
                    case "LoggingFolder":
                        options.LoggingOptions.LoggingFolder = element.Value;
                        break;
                    case "PrefixInstallLog":
                        options.LoggingOptions.PrefixInstallLog = Convert.ToBoolean(element.Value);
                        break;
                    case "VerboseLogging":
                        options.LoggingOptions.VerboseLogging = Convert.ToBoolean(element.Value);
                        break;
                    case "FailedInstallLogFolder":
                        options.LoggingOptions.FailedInstallationsLogsFolder = element.Value;
                        break;
                    case "MaxRuntime":
                        options.MaxRuntime = Convert.ToInt32(element.Value);
                        break;
                    case "MetaData":
                        options.MetaData = Convert.ToBoolean(element.Value);
                        break;
                    case "SccmFolder":
                        options.SccmFolder = element.Value;
                        break;
                    case "IntuneAssignments":
                        // Assignments are appended to the existing collection instead of replacing
                        // it.
                        options.IntuneAssignments.Items.AddRange(SearchPattern.GetIntuneAssignments(element));
                        break;
                    case "IntuneCategoryIDs":
                        options.IntuneCategoryIDs.AddRange(SearchPattern.GetCategories(element));
                        break;
                    case "IntuneAppEspIDs":
                        options.IntuneAppEspIDs.AddRange(SearchPattern.GetAppEspIDs(element));
                        break;
                    case "IntuneRoleScopeTagIDs":
                        options.IntuneAppRoleScopeTagIds.AddRange(SearchPattern.GetRoleScopeTagIDs(element));
                        break;
                    case "IntuneNamingConvention":
                        options.IntuneNamingConvention = element.Value;
                        break;
                    case "InheritIntuneNamingConvention":
                        // bool.Parse accepts the same case-insensitive "true"/"false" forms as
                        // Convert.ToBoolean used elsewhere in this switch.
                        options.InheritIntuneNamingConvention = bool.Parse(element.Value);
                        break;
                    case "SccmAdminCategories":
                        options.SccmAdminCategories.AddRange(SearchPattern.GetCategories(element));
                        break;
                    case "SccmUserCategories":
                        options.SccmUserCategories.AddRange(SearchPattern.GetCategories(element));
                        break;
                    case "SccmAppUpdateMode":
                        options.SccmAppUpdateMode = (Enums.UpdateMode)Convert.ToInt32(Enum.Parse(typeof(Enums.UpdateMode), element.Value));
                        break;
                    case "EnableSccmAppRetention":
                        options.EnableSccmAppRetention = Convert.ToBoolean(element.Value);
                        break;
                    case "AppRetentionRange":
                        options.SccmAppRetentionRange = Convert.ToInt32(element.Value);
                        break;
                    case "RemoveAdminCategoriesFromRetainedApps":
                        options.SccmAppRetentionRemoveAdminCategories = Convert.ToBoolean(element.Value);
                        break;
                    case "AppRetentionDeleteDeployments":
                        options.SccmAppRetentionDeleteDeployments = Convert.ToBoolean(element.Value);
                        break;
                    case "SccmAppUpgradeDelay":
                        // The raw delay is parsed first so it can be clamped into the range 0 to
                        // 32 on the next line, for example 40 becomes 32 and -5 becomes 0.
                        var rawDelay = Convert.ToInt32(element.Value);
                        options.SccmAppUpgradeDelay = Math.Min(32, Math.Max(0, rawDelay));
                        break;
                    case "SccmRoleScopeTagIDs":
                        options.SccmRoleScopeTagIDs.AddRange(SearchPattern.GetRoleScopeTagIDs(element));
                        break;
                    case "SccmEnforceRoleScopeTags":
                        options.SccmEnforceRoleScopeTags = Convert.ToBoolean(element.Value);
                        break;
                    case "EnforceIntuneAssignments":
                        options.EnforceIntuneAssignments = Convert.ToBoolean(element.Value);
                        break;
                    case "ContentDistributionOverride":
                        options.DistributionOverride = SearchPattern.GetContentDistributionOverride(element);
                        break;
                }
            }

            // A parse exception in any case above escapes before this return, and no partial
            // result is handed back.
            return options;
        }

        public static DateTime GetTime(ref string time)
        {
            // A fixed en-US culture makes parsing independent of the machine's regional settings,
            // which matches the en-US format that GetUsFormattedTime writes.
            var enUsCullture = new CultureInfo("en-US");
            // The current local time is the fallback, so unparsable or null input silently yields
            // "now" instead of an error. The ref parameter is never reassigned.
            var returnTime = DateTime.Now;

            try
            {
                returnTime = DateTime.Parse(time, enUsCullture);
            }
            catch
            {
            }

            return returnTime;
        }

        public static DayOfWeek GetDay(ref string day)
        {
            // Friday is the fallback for empty, null or unrecognized input, because any exception
            // is swallowed and this value is kept.
            var scheduleDay = DayOfWeek.Friday;

            try
            {
                // The caller's variable is rewritten in place through ref, for example "MONDAY"
                // becomes "Monday". An empty string throws in Substring, and that exception is
                // caught below.
                day = day.Substring(0, 1).ToUpper() + day.Substring(1).ToLower();

                // IsDefined is case-sensitive, so the casing normalization above is what lets
                // input such as "monday" match.
                if (Enum.IsDefined(typeof(DayOfWeek), day))
                {
                    scheduleDay = (DayOfWeek)Convert.ToInt32(Enum.Parse(typeof(DayOfWeek), day));
                }
            }
            catch
            {
            }

            return scheduleDay;
        }

        public void CopySettings(string sourceFilename, string destinationFilename)
        {
            try
            {
                var fileInfos = new FileInfo(sourceFilename);
                // The copy overwrites any existing destination file, and failures are only logged,
                // never rethrown.
                fileInfos.CopyTo(destinationFilename, true);
                _log?.LogDebug($"Settings copied to {destinationFilename}");
            }
            catch (Exception exp)
            {
                _log?.LogError($"An error occurred while copying the settings file to the backup folder: {exp.Message}");
            }
        }

        private void WriteXmlFormattedSchedule(ref XmlWriter writer)
        {
            // The time is copied to a local because GetUsFormattedTime takes it by ref.
            var scheduleTime = ScheduleTime;

            writer.WriteStartElement("Schedule");
            // This attribute is written before the try block so it is present even if formatting
            // below fails.
            writer.WriteAttributeString("runmissedsynconstartup", RunMissedSyncOnStartup.ToString());

            // The catch sits inside the element, so the WriteEndElement call below still runs
            // after a failure and the Schedule element stays closed.
            try
            {
                switch (ScheduleMethod)
                {
                    case Enums.SyncScheduleType.Disabled:
                        // In the disabled case no text value is written, only the method
                        // attribute.
                        writer.WriteAttributeString("method", "Never");
                        break;
                    case Enums.SyncScheduleType.Daily: // Daily
                        writer.WriteAttributeString("method", "Daily");
                        // XmlWriter requires every attribute to come before element content, so in
                        // each case the attributes precede WriteValue.
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                    case Enums.SyncScheduleType.Hourly:
                        writer.WriteAttributeString("method", "Hourly");
                        writer.WriteValue(HourlyInterval.ToString());
                        break;
                    case Enums.SyncScheduleType.Monthly:
                        writer.WriteAttributeString("method", "Monthly");
                        writer.WriteAttributeString("date", ScheduleDate.ToString());
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                    case Enums.SyncScheduleType.Weekly: // Weekly
                        writer.WriteAttributeString("method", "Weekly");
                        writer.WriteAttributeString("day", ScheduleDay.ToString());
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                    case Enums.SyncScheduleType.DayOfTheNthWeek:
                        writer.WriteAttributeString("method", "DayOfTheNthWeek");
                        writer.WriteAttributeString("rank", ScheduleRank.ToString());
                        writer.WriteAttributeString("day", ScheduleDay.ToString());
                        writer.WriteAttributeString("addoffset", AddOffsetDay.ToString());
                        writer.WriteAttributeString("offset", OffsetDay.ToString());
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                    case Enums.SyncScheduleType.LastWeekDayOfTheMonth:
                        writer.WriteAttributeString("method", "LastWeekDayOfTheMonth");
                        writer.WriteAttributeString("day", ScheduleDay.ToString());
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                    case Enums.SyncScheduleType.LastDayOfTheMonth:
                        writer.WriteAttributeString("method", "LastDayOfTheMonth");
                        writer.WriteValue(GetUsFormattedTime(ref scheduleTime));
                        break;
                }
            }
            catch (Exception exp)
            {
                _log?.LogError($"An error occurred while formatted date as XML: {exp.Message}");
            }

            writer.WriteEndElement();
        }

        private void WriteXmlFormattedSyncSchedules(ref XmlWriter writer)
        {
            try
            {
                writer.WriteStartElement("SyncSchedules");

                // A null list is treated as empty, so an empty SyncSchedules element is still
                // written.
                foreach (var saved in SyncSchedules ?? new List<SyncScheduleEntry>())
                {
                    // A missing recurrence is written with a default model's values, so every
                    // attribute below is always present.
                    var recurrence = saved.Recurrence ?? new SyncScheduleModel();

                    writer.WriteStartElement("Schedule");
                    writer.WriteAttributeString("id", saved.Id.ToString());
                    writer.WriteAttributeString("name", saved.Name ?? string.Empty);
                    writer.WriteAttributeString("enabled", saved.Enabled.ToString());
                    writer.WriteAttributeString("runmissedsynconstartup", saved.RunMissedOnStartup.ToString());
                    writer.WriteAttributeString("overlap", saved.OverlapBehavior.ToString());

                    // Enum values are written by name through ToString, not as numbers.
                    writer.WriteAttributeString("method", recurrence.ScheduleType.ToString());
                    writer.WriteAttributeString("hourlyinterval", recurrence.HourlyInterval.ToString());
                    writer.WriteAttributeString("day", recurrence.ScheduleDay.ToString());
                    writer.WriteAttributeString("date", recurrence.ScheduleDate.ToString());
                    writer.WriteAttributeString("rank", recurrence.ScheduleRank.ToString());
                    writer.WriteAttributeString("addoffset", recurrence.AddOffsetDay.ToString());
                    writer.WriteAttributeString("offset", recurrence.OffsetDay.ToString());
                    // The round-trip "o" format with the invariant culture keeps the full date,
                    // time and kind. This differs from the legacy Schedule element, which stores
                    // only an en-US short time.
                    writer.WriteAttributeString("time", recurrence.ScheduleTime.ToString("o", CultureInfo.InvariantCulture));

                    // A missing scope is persisted as the full scope, so on reload it is
                    // indistinguishable from an explicitly full one.
                    WriteXmlFormattedSyncScope(ref writer, saved.Scope ?? SyncScope.Full);

                    writer.WriteEndElement();
                }

                writer.WriteEndElement();
            }
            catch (Exception exp)
            {
                // Errors are logged and not rethrown, so the caller keeps writing the rest of the
                // document.
                _log?.LogError($"An error occurred while writing SyncSchedules as XML: {exp.Message}");
            }
        }

        /// <summary>
        /// Persists a scheduled sync's scope.
        /// </summary>
        private void WriteXmlFormattedSyncScope(ref XmlWriter writer, SyncScope scope)
        {
            writer.WriteStartElement("Scope");
            writer.WriteAttributeString("targets", scope.Targets.ToString());
            writer.WriteAttributeString("sources", scope.Sources.ToString());
            // Tenant IDs are flattened into one semicolon-separated attribute through JoinIdList.
            writer.WriteAttributeString("intunetenantids", JoinIdList(scope.IntuneTenantIds));
            writer.WriteAttributeString("priorityonly", scope.PriorityOnly.ToString());
            writer.WriteEndElement();
        }

        /// <summary>
        /// Sync report options, including the daily digest's last delivery marker.
        /// </summary>
        private void WriteXmlFormattedSyncReport(XmlWriter writer)
        {
            writer.WriteStartElement("SyncReport");
            writer.WriteAttributeString("mode", SyncReportMode.ToString());
            // The "c" TimeSpan format is culture-invariant, for example 7:30 becomes "07:30:00".
            writer.WriteAttributeString("dailytime", SyncReportDailyTime.ToString("c", CultureInfo.InvariantCulture));

            // The attribute is omitted entirely when no digest has been delivered, rather than
            // written empty.
            if (SyncReportLastDigestUtc.HasValue)
            {
                // Normalized to UTC before serializing.
                writer.WriteAttributeString(
                    "lastdigestutc",
                    SyncReportLastDigestUtc.Value.ToUniversalTime().ToString("o", System.Globalization.CultureInfo.InvariantCulture));
            }

            writer.WriteEndElement();
        }

        private static string JoinIdList(IEnumerable<string> values)
        {
            // Blank and null entries are dropped before joining, for example ["a", " ", null, "b"]
            // becomes "a;b". A null sequence yields an empty string.
            return values == null ? string.Empty : string.Join(";", values.Where(value => !string.IsNullOrWhiteSpace(value)));
        }

        private string GetUsFormattedTime(ref DateTime time)
        {
            // This default is returned only if formatting throws.
            var formattedTime = "07:00 AM";

            try
            {
                // "h:m tt" pads neither hours nor minutes, so 07:05 is written as "7:5 AM".
                // GetTime parses this form back using the same en-US culture.
                formattedTime = time.ToString("h:m tt", CultureInfo.CreateSpecificCulture("en-US"));
            }
            catch (Exception exp)
            {
                _log?.LogError($"An error occurred while formatted time as US format: {exp.Message}");
            }
            return formattedTime;
        }

        private Enums.CallingProcess GetCallingClassName()
        {
            var frame = string.Empty;

            try
            {
                // Frame 3 is counted up the stack from this method, so the result depends on
                // exactly how many calls lie between here and the real caller. Adding or removing
                // a call in between changes which class is seen.
                frame = new StackTrace().GetFrame(3).GetMethod().ReflectedType.Name;

                // The comparison ignores case, and only these two class names are recognized.
                if (string.Compare(frame, "FrmSettings", true) == 0)
                {
                    return Enums.CallingProcess.UserInterface;
                }

                if (string.Compare(frame, "Worker", true) == 0)
                {
                    return Enums.CallingProcess.Service;
                }
            }
            catch
            {
            }

            // This is also the result when the stack is too shallow, because the resulting null
            // reference is caught above.
            return Enums.CallingProcess.Undefined;
        }

        public static string GetScheduleMethodName(Enums.SyncScheduleType scheduleMethod)
        {
            var value = string.Empty;

            try
            {
                // All four month-based schedule types collapse to "monthly", so the reported name
                // cannot tell them apart.
                switch (scheduleMethod)
                {
                    case Enums.SyncScheduleType.Disabled:
                        value = "disabled";
                        break;
                    case Enums.SyncScheduleType.Daily:
                        value = "daily";
                        break;
                    case Enums.SyncScheduleType.Hourly:
                        value = "hourly";
                        break;
                    case Enums.SyncScheduleType.DayOfTheNthWeek:
                    case Enums.SyncScheduleType.LastDayOfTheMonth:
                    case Enums.SyncScheduleType.LastWeekDayOfTheMonth:
                    case Enums.SyncScheduleType.Monthly:
                        value = "monthly";
                        break;
                    case Enums.SyncScheduleType.Weekly:
                        value = "weekly";
                        break;
                    default:
                        _log?.LogWarning($"Schedule method {scheduleMethod} is unknown and won't be reported.");
                        // An undefined enum value falls through to its ToString form, which is its
                        // number when the value has no name.
                        value = scheduleMethod.ToString();
                        break;
                }
            }
            catch
            {
            }

            return value;
        }

        /// <summary>
        /// The XML element and attribute values are stored as unencrypted clear text for providers that do not encrypt.
        /// </summary>
        private string DecryptPassword(string encryptedText)
        {
            // With no provider, values are stored as clear text and returned unchanged, with null
            // mapped to empty.
            if (_cryptoProvider == null)
                return encryptedText ?? string.Empty;

            // Ciphertext encrypted with another installation's key cannot be
            // decrypted here, so the value is cleared and counted as dropped.
            if (_secretsEncryptedWithForeignKeys)
            {
                // Only non-empty values count as dropped, so absent secrets do not inflate the
                // count.
                if (!string.IsNullOrEmpty(encryptedText))
                    _droppedSecretCount++;

                return string.Empty;
            }

            // The order of checks matters: the foreign-key check runs before any decryption
            // attempt, so no decryption is tried with a mismatched key.
            string decrypted;

            // Only damage to a single value is isolated here; key failures and
            // strict loads keep propagating.
            try
            {
                // When the exception filter below is false, the exception leaves this method
                // unchanged and can fail the whole load.
                decrypted = _cryptoProvider.Decrypt(encryptedText);
            }
            catch (Exception ex) when (!_throwOnLoadFailure && IsUnreadableCiphertext(ex))
            {
                // Each isolated failure is counted, and the value reads as empty while the rest of
                // the setting is still loaded.
                _unreadableSecretCount++;
                _log?.LogError(
                    "A stored secret could not be decrypted, so it was read as empty" +
                    " and the rest of the setting that contains it was preserved." +
                    " Re-enter the affected secret and save. Reason: " + ex.Message);

                return string.Empty;
            }

            // On a strict load, ciphertext that is present but decrypts to
            // nothing fails the load.
            if (_throwOnLoadFailure && !string.IsNullOrEmpty(encryptedText) && string.IsNullOrEmpty(decrypted))
                throw new InvalidDataException("An encrypted setting could not be decrypted.");

            // On a lenient load, an empty decryption result is returned as is.
            return decrypted;
        }

        /// <summary>
        /// A key failure affects the whole store and must keep propagating. A format,
        /// cryptographic or decoding failure on a single value is isolated to that value.
        /// </summary>
        private static bool IsUnreadableCiphertext(Exception ex)
        {
            // Checked first so a key failure keeps failing the store.
            if (ex is SettingsCryptoKeyException)
                return false;

            // Any other exception type makes the filter false, so it propagates from
            // DecryptPassword.
            return ex is FormatException ||
                   ex is CryptographicException ||
                   ex is DecoderFallbackException;
        }

        private string EncryptPassword(string clearText)
        {
            // This mirrors DecryptPassword: without a provider, the clear text is stored as is and
            // null becomes empty.
            if (_cryptoProvider == null)
                return clearText ?? string.Empty;

            // A null value is passed to the provider as is, so its handling depends on the
            // provider.
            return _cryptoProvider.Encrypt(clearText);
        }

        /// <summary>
        /// For some reason, the URL of the timestamp has been lost. This happens for some users
        /// and this is the reason that '_timestampServerUrlRestored' has been put in place to
        /// log this issue. The users do not find why. We try to restore the URL from the backup folder.
        /// </summary>
        private void SetBackTimestampServerUrl()
        {
            try
            {
                _log?.LogInformation($"Trying to restore the lost timestamp server URL.");
                // The backup folder is resolved against the current directory. If it does not
                // exist, GetFiles throws, the outer catch logs the error, and the default values
                // below are applied.
                var backupFolder = new DirectoryInfo(System.IO.Path.Combine(FileSystem.GetCurrentDirectory(), "backup"));
                var settingsFiles = new List<SettingsFile>();

                foreach (var file in backupFolder.GetFiles(@"*.xml"))
                {
                    try
                    {
                        // A file whose description cannot be built is skipped, so one bad file
                        // does not stop the scan.
                        settingsFiles.Add(new SettingsFile(file.FullName, file.LastWriteTime));
                    }
                    catch (Exception exp)
                    {
                        // Ignore this file.
                        _log?.LogInformation($"Ignoring {file.FullName} when trying to set back the timestamp server URL. {exp.Message}");
                    }
                }

                // The order of the scan, and therefore which backup wins, comes from
                // SettingsFile's own comparison.
                settingsFiles.Sort();
                _log?.LogInformation($"{settingsFiles.Count} settings files in the backup folder.");

                for (var i = 0; i < settingsFiles.Count; i++)
                {
                    try
                    {
                        // Each backup is loaded as a full settings instance with the same crypto
                        // provider, so backups encrypted under the same key can be read.
                        var temp = new CoreSettings(settingsFiles[i].Path, _cryptoProvider, false);

                        // A backup qualifies if it either uses the default server or names an
                        // explicit URL. The first match in sorted order wins, and the method
                        // returns immediately.
                        if (temp.UseDefaultTimestampServer || !string.IsNullOrEmpty(temp.TimestampServerUrl))
                        {
                            _log?.LogInformation($"{ settingsFiles[i].Path } contains valid timestamp server info");
                            UseDefaultTimestampServer = temp.UseDefaultTimestampServer;
                            TimestampServerUrl = temp.TimestampServerUrl;
                            _timestampServerUrlRestored = true;
                            return;
                        }
                    }
                    catch(Exception exp)
                    {
                        // A backup that fails to load is skipped and the scan moves to the next
                        // file.
                        _log?.LogWarning($"{ settingsFiles[i].Path } will be ignored. {exp.Message}");
                    }
                }
            }
            catch(Exception exp)
            {
                _log?.LogException("when setting back timestamp server URL", exp);
            }

            // This point is reached only when no backup qualified or the scan itself failed.
            _log?.LogWarning("We did not find any suitable settings for the timestamp server URL in the backup folder. We'll use the default values.");
            UseDefaultTimestampServer = true;
            TimestampServerUrl = "http://timestamp.digicert.com";
            // The restored flag is set here too, so it records that a restore was attempted,
            // including when defaults were used instead of a backup.
            _timestampServerUrlRestored = true;
        }
    }
}
