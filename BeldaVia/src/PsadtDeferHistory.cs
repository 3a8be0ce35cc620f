/*
 * Keeps a per-install record of how many deferrals remain or until when a deployment may be
 * deferred, stored as one registry subkey per install name under the defer history path in either
 * the current user or the local machine hive. The constructor reads both hives into an in-memory
 * list, which GetItem searches and CreateInitialDeferHistoryItem appends to after writing its
 * first record. DecreaseDeferCount and GetNewDeferHistoryItem are static and never touch that
 * list: the first changes only the registry, the second builds an unsaved item from the arguments.
 */
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Globalization;
using evlaDex.Shared.Enums;

namespace BeldaVia
{
    public class PsadtDeferHistory
    {
        /// <summary>
        /// Filled from both hives at construction and appended to by CreateInitialDeferHistoryItem;
        /// nothing removes or refreshes entries.
        /// </summary>
        private readonly List<DeferHistoryItem> _items = new List<DeferHistoryItem>();

        private const string deferTimesValueName = "DeferTimesRemaining";
        private const string deferDeadlineValueName = "DeferDeadline";
        private const string deferHistoryKeyPath = @"Software\PSAppDeployToolkit\DeferHistory";

        public PsadtDeferHistory()
        {
            Load();
        }

        public DeferHistoryItem GetItem(string installName, DeferHistoryTarget target)
        {
            Logger.Write($"Getting defer history for: {installName}, and Target: {target}", Logger.Severity.Debug);

            // Name matching ignores case and the target must also match; the result is null when
            // no item fits.
            return _items.Find((i) => i.KeyName.Equals(installName, StringComparison.OrdinalIgnoreCase) && i.Target == target);
        }

        public DeferHistoryItem CreateInitialDeferHistoryItem(Arguments arg, string installName, DeferHistoryTarget target)
        {
            var di = new DeferHistoryItem(target, installName);

            Logger.Write($"Creating initial defer history item for: {installName}, and Target: {target}", Logger.Severity.Debug);

            using (var hive = (target == DeferHistoryTarget.User ? Registry.CurrentUser : Registry.LocalMachine).CreateSubKey(deferHistoryKeyPath))
            using (var key = hive.CreateSubKey(installName))
            {
                switch (arg.DeferPolicy)
                {
                    case ScriptRunnerEnums.DeferPolicy.Indefinitely:
                    case ScriptRunnerEnums.DeferPolicy.Count:

                        // Indefinitely is recorded as -1 remaining deferrals; under Count, a
                        // DeferCount of 5 stores 5.
                        var value = arg.DeferPolicy == ScriptRunnerEnums.DeferPolicy.Count ? arg.DeferCount : -1;

                        key.SetValue(deferTimesValueName, value, RegistryValueKind.DWord);
                        di.DeferTimesRemaining = value;
                        break;

                    case ScriptRunnerEnums.DeferPolicy.Deadline:

                        key.SetValue(deferDeadlineValueName, arg.DeferUntilDate.ToString(CultureInfo.CurrentCulture), RegistryValueKind.String); // Must use string here, otherwise we run into locale (culture) issues!
                        // ParseDeferDeadline reads this string back with the current culture as
                        // well, so a later run under a different culture may fail to parse it and
                        // get a null deadline.
                        di.DeferDeadline = arg.DeferUntilDate;
                        break;

                    default:
                        // The install subkey has already been created by this point and stays
                        // behind without values.
                        throw new InvalidOperationException($"Unsupported DeferPolicy: {arg.DeferPolicy}");
                }

                _items.Add(di);

                return di;
            }
        }

        public static void DecreaseDeferCount(Arguments arg, string installName, DeferHistoryTarget target)
        {
            using (var hive = (target == DeferHistoryTarget.User ? Registry.CurrentUser : Registry.LocalMachine).CreateSubKey(deferHistoryKeyPath))
            using (var key = hive.CreateSubKey(installName))
            {
                // Do a final fallbackCheck, if the key actually exists and we don't fail with an exception for the int type.
                var deferTimeInKey = key.GetValue(deferTimesValueName, arg.DeferCount) as int?;
                // A stored DWORD of 3 becomes 2; a missing value lets the default arg.DeferCount
                // be decremented instead, and a non-integer value makes the cast yield null and
                // resets the count to arg.DeferCount. Items already cached in an instance keep
                // their old count.
                key.SetValue(deferTimesValueName, deferTimeInKey.HasValue ? deferTimeInKey.Value - 1 : arg.DeferCount, RegistryValueKind.DWord);
            }
        }

        public static DeferHistoryItem GetNewDeferHistoryItem(Arguments arg, string installName, DeferHistoryTarget target)
        {
            Logger.Write($"Creating new defer history item for: {installName}, and Target: {target}", Logger.Severity.Debug);

            var di = new DeferHistoryItem(target, installName);
            // Any policy other than Count or Deadline, such as Indefinitely, leaves both fields
            // null rather than throwing.
            switch (arg.DeferPolicy)
            {
                case ScriptRunnerEnums.DeferPolicy.Count:
                    di.DeferTimesRemaining = arg.DeferCount;
                    break;
                case ScriptRunnerEnums.DeferPolicy.Deadline:
                    // The deadline is local time counted from now: a DeferUntil of 3 gives the
                    // moment three days ahead.
                    di.DeferDeadline = DateTime.Now.AddDays(arg.DeferUntil);
                    break;
            }
            return di;
        }


        private void Load()
        {
            // User entries are read before machine entries; both land in the same list, told apart
            // only by Target.
            LoadDeferHistory(Registry.CurrentUser, DeferHistoryTarget.User);
            LoadDeferHistory(Registry.LocalMachine, DeferHistoryTarget.Machine);
        }

        private void LoadDeferHistory(RegistryKey targetKey, DeferHistoryTarget deferHistoryTarget)
        {
            Logger.Write($"Loading defer history for target: {deferHistoryTarget}", Logger.Severity.Debug);

            try
            {
                // Opened read-only; a missing history path yields null and simply adds no items.
                using (var hive = targetKey.OpenSubKey(deferHistoryKeyPath, false))
                {
                    if (hive != null)
                    {
                        foreach (var keyName in hive.GetSubKeyNames())
                        {
                            // This inner try logs and skips one unreadable entry while the rest
                            // still load; the outer try covers failure to open the path itself.
                            try
                            {
                                Logger.Write($"Reading defer history item: {keyName}", Logger.Severity.Debug);

                                var di = new DeferHistoryItem(deferHistoryTarget, keyName);
                                var key = hive.OpenSubKey(keyName, false);
                                // The as-casts turn a missing value, or one of another registry
                                // type, into null instead of throwing.
                                di.DeferTimesRemaining = key.GetValue(deferTimesValueName) as int?;
                                di.DeferDeadline = ParseDeferDeadline(key.GetValue(deferDeadlineValueName) as string);

                                Logger.Write($"Defer history item: {di.Target}, {di.KeyName}, {di.DeferTimesRemaining}, {di.DeferDeadline}", Logger.Severity.Debug);
                                _items.Add(di);
                            }
                            catch (Exception e)
                            {
                                Logger.WriteException($"Error reading defer history item: {keyName}", e, Logger.Severity.Errors);
                            }
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException($"Error reading defer history from registry path: {deferHistoryKeyPath}", ex, Logger.Severity.Errors);
            }
        }

        /// <summary>
        /// Null, empty or unparseable text all map to null, so a corrupt deadline reads the same as
        /// no deadline.
        /// </summary>
        private static DateTime? ParseDeferDeadline(string deadlineString)
        {
            if (string.IsNullOrEmpty(deadlineString))
            {
                return null;
            }
            else
            {
                if (DateTime.TryParse(deadlineString, CultureInfo.CurrentCulture, DateTimeStyles.None, out DateTime deadline))
                {
                    return deadline;
                }
                else
                {
                    return null;
                }
            }
        }
    }

    /// <summary>
    /// One defer record; its key name and target are fixed at creation, only code in this assembly
    /// can create one, and a null key name is rejected.
    /// </summary>
    public class DeferHistoryItem
    {
        internal DeferHistoryItem(DeferHistoryTarget target, string keyName)
        {
            KeyName = keyName ?? throw new ArgumentNullException(nameof(keyName));
            Target = target;
        }

        public string KeyName { get; }
        public int? DeferTimesRemaining { get; set; }
        public DateTime? DeferDeadline { get; set; }
        public DeferHistoryTarget Target { get; }
    }
}
