using System;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using AlroRex.Events;

namespace AlroRex.Resiliency.Migration
{
    /// <summary>
    /// Common pieces used by every migration inbox consumer.
    /// </summary>
    public static class MigrationInbox
    {
        /// <summary>Topic every migration event is received under.</summary>
        public const string Topic = "Migration";

        /// <summary>
        /// Keys longer than this are replaced by a 71-character hash form, "sha256-" followed by 64
        /// hex characters.
        /// </summary>
        private const int MaxKeyLength = 200;

        /// <summary>
        /// Business key for an upload event.
        ///
        /// The migration id, deployment type and update identify the product, while the
        /// revision distinguishes a deliberate re-upload from receiving the same event again.
        /// </summary>
        public static string KeyFor(TriggerFileUploadEvent fileUploadEvent)
        {
            if (fileUploadEvent == null)
            {
                throw new ArgumentNullException(nameof(fileUploadEvent));
            }

            // A null part is joined as an empty string, so a missing id and an empty id produce
            // the same key.
            return Condense(string.Join(
                "|",
                fileUploadEvent.MigrationId,
                fileUploadEvent.DeploymentTypeUniqueId,
                fileUploadEvent.UpdateId,
                fileUploadEvent.RevisionId.ToString()
            ));
        }

        /// <inheritdoc cref="KeyFor(TriggerFileUploadEvent)"/>
        public static string KeyFor(TriggerAdditionalFileUploadEvent additionalFileUploadEvent)
        {
            if (additionalFileUploadEvent == null)
            {
                throw new ArgumentNullException(nameof(additionalFileUploadEvent));
            }

            // Sorted so the same set of names always yields the same key regardless of the
            // order they were supplied in, otherwise a resend in a different order would look
            // like a different event and be processed twice.
            var fileNames = additionalFileUploadEvent.FileNames == null
                ? string.Empty
                : string.Join(
                    ",",
                    additionalFileUploadEvent.FileNames
                        .Where(name => !string.IsNullOrWhiteSpace(name))
                        .OrderBy(name => name, StringComparer.OrdinalIgnoreCase)
                );

            return Condense(string.Join(
                "|",
                additionalFileUploadEvent.ProductMigrationId,
                additionalFileUploadEvent.DeploymentTypeId,
                fileNames
            ));
        }

        /// <summary>
        /// Business key for a command event.
        ///
        /// Keyed on the correlation id, which the console mints per request, rather than on the
        /// publish time: two deliveries of the same request must collapse to one row, while two
        /// deliberate requests made close together must not. Falls back to the console's own
        /// publish time only for a sender that did not supply a correlation id.
        /// </summary>
        public static string KeyForSignal(Guid? correlationId, DateTime? eventTime)
        {
            // An empty Guid counts as absent, so it cannot collapse unrelated requests into one
            // key.
            if (correlationId.HasValue && correlationId.Value != Guid.Empty)
            {
                return correlationId.Value.ToString("D");
            }

            if (eventTime.HasValue && eventTime.Value != default(DateTime))
            {
                // The ticks of the event time are used with no time-zone handling, so the same
                // moment sent as local time and as UTC gives different keys.
                return $"at-{eventTime.Value.Ticks}";
            }

            // Every request with neither a correlation id nor an event time shares this key, so
            // later ones are treated as duplicates of the first.
            return "unidentified";
        }

        /// <summary>
        /// Keeps the key bounded, hashing any key that is unusually long. The hash is
        /// deterministic, so redelivery of the same event still produces the same key.
        /// </summary>
        private static string Condense(string key)
        {
            // A null key is passed through unchanged instead of being hashed.
            if (key == null || key.Length <= MaxKeyLength)
            {
                return key;
            }

            using (var sha = SHA256.Create())
            {
                var hash = sha.ComputeHash(Encoding.UTF8.GetBytes(key));
                return "sha256-" + BitConverter.ToString(hash).Replace("-", string.Empty);
            }
        }
    }
}
