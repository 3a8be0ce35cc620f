/*
 * Decodes a Base64 string into a bit stream and reads it field by field to fill an Arguments
 * object: install action, blocking-process handling, notification and defer settings, an extra
 * argument, process names and a vendor name. MinifiedCommandLine turns every decoded byte into
 * eight booleans, least significant bit first, and holds them in one queue. Expand and
 * ExpandUserNotificationPolicy then pull booleans, bytes, big-endian integers and UTF-8 strings
 * strictly in sequence, so the order of pulls is the wire format and earlier bits decide which
 * later fields exist. OverrideArguments copies settings from one Arguments object onto another.
 */
using evlaDex.Shared.Enums;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Text;

using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace BeldaVia
{
    /// <summary>
    /// Static entry points; all decoding state lives in the MinifiedCommandLine instance created
    /// for each call to Expand.
    /// </summary>
    public static class MinifiedCommandLineExpander
    {
        /// <summary>
        /// Only written to the log next to the stream's version byte; the decode branches below
        /// test the stream's version, not this constant.
        /// </summary>
        public const int BUILDER_VERSION = 2;

        /// <summary>
        /// Fills arguments in place. It throws ArgumentException for a blank string,
        /// FormatException from Convert for bad Base64, and InvalidOperationException for a
        /// rejected bit pattern or when the stream runs out before a field is complete.
        /// </summary>
        public static void Expand(Arguments arguments)
        {
            if (string.IsNullOrWhiteSpace(arguments.MinifiedCommandLine))
            {
                throw new ArgumentException("The minified command line cannot be null or empty.", nameof(arguments.MinifiedCommandLine));
            }

            var minifiedCommandLine = new MinifiedCommandLine(arguments.MinifiedCommandLine);

            // The first pull is a whole byte, so it equals the first decoded byte; a value of 0
            // means the stream ends after the additional argument.
            var version = minifiedCommandLine.PullByte();
            Logger.Write(string.Format("Minified command line version: {0}, Builder version: {1}", version, BUILDER_VERSION), Logger.Severity.Information);

            // Two bits pick the action in pull order: 00 installs, 10 (first bit set) uninstalls,
            // 01 updates, and 11 is rejected.
            var bit0 = minifiedCommandLine.PullBoolean();
            var bit1 = minifiedCommandLine.PullBoolean();

            if (!bit0 && !bit1)
            {
                arguments.InstallPackage = true;
            }
            else if (bit0 && !bit1)
            {
                arguments.UninstallPackage = true;
            }
            else if (!bit0 && bit1)
            {
                arguments.UpdatePackage = true;
            }
            else
            {
                throw new InvalidOperationException("Invalid install behavior.");
            }

            arguments.DeleteShortcut = minifiedCommandLine.PullBoolean();

            // These bits decide how many more fields follow: 00 Kill reads nothing else, 01 Skip
            // reads one restart flag, 10 Skip reads a snooze delay, and 11 Notify reads a restart
            // flag and the notification block.
            var bit2 = minifiedCommandLine.PullBoolean();
            var bit3 = minifiedCommandLine.PullBoolean();

            if (!bit2 && !bit3)
            {
                arguments.BlockingProcessPolicy = BlockingProcessMgmtPolicy.Kill;
            }
            else if (!bit2 && bit3)
            {
                arguments.BlockingProcessPolicy = BlockingProcessMgmtPolicy.Skip;
                
                arguments.PreventConflictingProcessRestart = minifiedCommandLine.PullBoolean();
            }
            else if (bit2 && !bit3)
            {
                arguments.BlockingProcessPolicy = BlockingProcessMgmtPolicy.Skip;
                
                // A four-byte big-endian value; a delay of zero or less ends this branch, so no
                // restart flag or notification block is encoded after it.
                arguments.SnoozingNotificationDelay = minifiedCommandLine.PullInteger();

                if (arguments.SnoozingNotificationDelay > 0)
                {
                    arguments.PreventConflictingProcessRestart = minifiedCommandLine.PullBoolean();

                    ExpandUserNotificationPolicy(arguments, minifiedCommandLine);
                }
            }
            else if (bit2 && bit3)
            {
                arguments.BlockingProcessPolicy = BlockingProcessMgmtPolicy.Notify;
                
                arguments.PreventConflictingProcessRestart = minifiedCommandLine.PullBoolean();

                ExpandUserNotificationPolicy(arguments, minifiedCommandLine);
            }
            else
            {
                throw new InvalidOperationException("Invalid blocking process management policy.");
            }

            // Length in bytes, 0 to 255; zero leaves AdditionalArg as it was.
            var additionalArgLength = minifiedCommandLine.PullByte();

            if (additionalArgLength > 0)
            {
                // Multi-byte UTF-8 characters count as several bytes toward the length.
                arguments.AdditionalArg = minifiedCommandLine.PullString(additionalArgLength);
            }

            // Fields from here on exist only in streams whose version byte is above zero; reading
            // them from a version 0 stream would consume bits that are not there.
            if (version > 0)
            {
                arguments.DisableSelfUpdaters = minifiedCommandLine.PullBoolean();
            }

            if (version > 0)
            {
                var processNamesLength = minifiedCommandLine.PullByte();

                if (processNamesLength > 0)
                {
                    // Names are separated by '|' and empty pieces are dropped, so "a.exe||b.exe"
                    // gives two names.
                    var processNames = minifiedCommandLine.PullString(processNamesLength).Split(new[] { '|' }, StringSplitOptions.RemoveEmptyEntries).ToList();

                    // Both properties receive the same list instance, so a change made through one
                    // is seen through the other.
                    arguments.KillProcessList = processNames;
                    arguments.SkipProcessList = processNames;
                }
            }

            if (version > 0)
            {
                var vendorNameLength = minifiedCommandLine.PullByte();

                if (vendorNameLength > 0)
                {
                    arguments.VendorName = minifiedCommandLine.PullString(vendorNameLength);
                }
            }
        }

        /// <summary>
        /// Reads timeout, notification, focus-assist and, when deferral is allowed, defer settings
        /// in that fixed order; callers pull the restart flag before calling it.
        /// </summary>
        private static void ExpandUserNotificationPolicy(Arguments arguments, MinifiedCommandLine mcl)
        {
            arguments.TimeOutUseMaxRuntime = mcl.PullBoolean();
            arguments.UserNotificationTimeOut = mcl.PullInteger();

            // A set bit means AutoClose; only AllowDefer goes on to read defer fields.
            arguments.NotificationPolicy = mcl.PullBoolean() ? NotificationPolicy.AutoClose : NotificationPolicy.AllowDefer;

            var bit5 = mcl.PullBoolean();
            var bit6 = mcl.PullBoolean();
            var bit7 = mcl.PullBoolean();

            // Bits in pull order: 000 discards, 001 shows, 010 shows only on the last chance;
            // every other pattern throws.
            if (!bit5 && !bit6 && !bit7)
            {
                arguments.FocusAssistPolicy = FocusAssistPolicy.DiscardNotification;
            }
            else if (!bit5 && !bit6 && bit7)
            {
                arguments.FocusAssistPolicy = FocusAssistPolicy.ShowNotification;
            }
            else if (!bit5 && bit6 && !bit7)
            {
                arguments.FocusAssistPolicy = FocusAssistPolicy.ShowIfLastChance;
            }
            else
            {
                throw new InvalidOperationException("Invalid focus assist policy.");
            }

            if (arguments.NotificationPolicy == NotificationPolicy.AllowDefer)
            {
                var bit8 = mcl.PullBoolean();
                var bit9 = mcl.PullBoolean();
                
                // 00 closes and updates, 01 snoozes; a set first bit throws.
                if (!bit8 && !bit9)
                {
                    arguments.DeferPolicyDefaultAction = DeferPolicyDefaultAction.CloseAndUpdate;
                }
                else if (!bit8 && bit9)
                {
                    arguments.DeferPolicyDefaultAction = DeferPolicyDefaultAction.Snooze;
                }
                else
                {
                    throw new InvalidOperationException("Invalid defer policy default action.");
                }

                var bit10 = mcl.PullBoolean();
                var bit11 = mcl.PullBoolean();
                var bit12 = mcl.PullBoolean();
                
                // 000 defers without limit and reads nothing more, 001 reads a count, and 010
                // reads a DeferUntil integer.
                if (!bit10 && !bit11 && !bit12)
                {
                    arguments.DeferPolicy = DeferPolicy.Indefinitely;
                }
                else if (!bit10 && !bit11 && bit12)
                {
                    arguments.DeferPolicy = DeferPolicy.Count;

                    arguments.DeferCount = mcl.PullInteger();
                }
                else if (!bit10 && bit11 && !bit12)
                {
                    arguments.DeferPolicy = DeferPolicy.Deadline;

                    arguments.DeferUntil = mcl.PullInteger();
                }
            }
        }

        /// <summary>
        /// Scalar settings are copied unconditionally, false and zero included. The text and list
        /// fields are copied only when the overriding value is non-empty, so otherwise the target
        /// keeps its own.
        /// </summary>
        public static void OverrideArguments(Arguments targetArguments, Arguments overridingArguments)
        {
            targetArguments.MinifiedCommandLine = overridingArguments.MinifiedCommandLine;

            targetArguments.InstallPackage = overridingArguments.InstallPackage;
            targetArguments.UninstallPackage = overridingArguments.UninstallPackage;
            targetArguments.UpdatePackage = overridingArguments.UpdatePackage;

            targetArguments.DeleteShortcut = overridingArguments.DeleteShortcut;

            targetArguments.DisableSelfUpdaters = overridingArguments.DisableSelfUpdaters;

            targetArguments.BlockingProcessPolicy = overridingArguments.BlockingProcessPolicy;
            targetArguments.PreventConflictingProcessRestart = overridingArguments.PreventConflictingProcessRestart;
            targetArguments.TimeOutUseMaxRuntime = overridingArguments.TimeOutUseMaxRuntime;
            targetArguments.UserNotificationTimeOut = overridingArguments.UserNotificationTimeOut;
            targetArguments.NotificationPolicy = overridingArguments.NotificationPolicy;
            targetArguments.FocusAssistPolicy = overridingArguments.FocusAssistPolicy;
            targetArguments.DeferPolicyDefaultAction = overridingArguments.DeferPolicyDefaultAction;
            targetArguments.DeferPolicy = overridingArguments.DeferPolicy;
            targetArguments.DeferCount = overridingArguments.DeferCount;
            targetArguments.DeferUntil = overridingArguments.DeferUntil;

            if (!string.IsNullOrEmpty(overridingArguments.AdditionalArg))
            {
                targetArguments.AdditionalArg = overridingArguments.AdditionalArg;
            }

            if (overridingArguments.KillProcessList != null && overridingArguments.KillProcessList.Count > 0)
            {
                // The reference is assigned, so both objects share one list afterwards.
                targetArguments.KillProcessList = overridingArguments.KillProcessList;
            }

            if (overridingArguments.SkipProcessList != null && overridingArguments.SkipProcessList.Count > 0)
            {
                targetArguments.SkipProcessList = overridingArguments.SkipProcessList;
            }

            if (!string.IsNullOrWhiteSpace(overridingArguments.VendorName))
            {
                targetArguments.VendorName = overridingArguments.VendorName;
            }

            // Copied unconditionally like the other scalars.
            targetArguments.SnoozingNotificationDelay = overridingArguments.SnoozingNotificationDelay;
        }
    }

    /// <summary>
    /// Holds the decoded stream as a queue of booleans; each Pull method consumes from the front,
    /// so an instance can be read only once and in order.
    /// </summary>
    internal class MinifiedCommandLine
    {
        private readonly Queue _bits = new Queue();

        public MinifiedCommandLine(string initialValues)
        {
            // Throws FormatException if the text is not valid Base64.
            var bytes = Convert.FromBase64String(initialValues);

            foreach (var eachByte in bytes)
            {
                // A BitArray over one byte enumerates its least significant bit first, so byte
                // 0x05 enqueues true, false, true and then five falses.
                BitArray ba = new BitArray(new byte[] { eachByte });

                foreach (var bit in ba)
                {
                    _bits.Enqueue(bit);
                }
            }
        }
        internal bool PullBoolean()
        {
            // Queue.Dequeue throws InvalidOperationException once every bit has been consumed.
            var dequeued = _bits.Dequeue();

            if (dequeued is bool)
            {
                return (bool)dequeued;
            }

            throw new InvalidOperationException();
        }

        internal byte PullByte()
        {
            // A pull need not start on a decoded byte boundary; after an odd number of boolean
            // pulls, a byte is assembled from bits of two adjacent decoded bytes.
            var sequenceOfBits = new bool[8];

            for (int i = 0; i < 8; i++)
            {
                sequenceOfBits[i] = PullBoolean();
            }

            // Bit i of the result is the i-th pulled bit, which mirrors the constructor, so an
            // aligned pull returns the original byte.
            var bitArray = new BitArray(sequenceOfBits);
            var byteArray = new byte[1];

            bitArray.CopyTo(byteArray, 0);

            return byteArray[0];
        }

        internal int PullInteger()
        {
            var byteArray = new byte[4];

            // The first byte pulled is stored last, which makes the stream big-endian on a
            // little-endian machine: 0x00 0x00 0x01 0x2C yields 300.
            for (int i = 3; i >= 0; i--)
            {
                byteArray[i] = PullByte();
            }

            return BitConverter.ToInt32(byteArray, 0);
        }

        internal string PullString(int length)
        {
            // length counts bytes, not characters.
            var chars = new byte[length];

            for (int i = 0; i < length; i++)
            {
                chars[i] = PullByte();
            }

            return Encoding.UTF8.GetString(chars);
        }
    }
}
