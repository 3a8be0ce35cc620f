using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace AlroRex.Settings
{
    /// <summary>
    /// The outcome of importing a Settings.xml file.
    ///
    /// Unlike <see cref="SettingsSaveResult"/>, this has an outcome the import flow must ask the operator
    /// about rather than report: a file whose secrets cannot be decrypted on this installation.
    /// </summary>
    public sealed class SettingsImportResult
    {
        /// <summary>
        /// Private so every instance comes from a factory that keeps the flags consistent: Success
        /// and RequiresSecretLossConfirmation are never both true.
        /// </summary>
        private SettingsImportResult(
            bool success,
            bool requiresSecretLossConfirmation,
            int droppedSecretCount,
            SettingsSaveFailureKind failureKind,
            string userMessage,
            IReadOnlyList<string> warnings = null,
            int? statusCode = null,
            string serverMessage = null)
        {
            Success = success;
            RequiresSecretLossConfirmation = requiresSecretLossConfirmation;
            DroppedSecretCount = droppedSecretCount;
            FailureKind = failureKind;
            UserMessage = userMessage;
            // Normalized so callers can enumerate Warnings without a null check.
            Warnings = warnings ?? Array.Empty<string>();
            StatusCode = statusCode;
            ServerMessage = serverMessage;
        }

        /// <summary>
        /// True only when the file was written to disk.
        /// </summary>
        public bool Success { get; }

        /// <summary>
        /// True when one or more secrets in the file could not be decrypted, and the operator has to agree
        /// to lose them before the file is imported.
        /// </summary>
        public bool RequiresSecretLossConfirmation { get; }

        /// <summary>
        /// How many secret fields could not be decrypted. Zero when every secret in the file decrypted.
        /// </summary>
        public int DroppedSecretCount { get; }

        /// <summary>
        /// Why the import did not complete. <see cref="SettingsSaveFailureKind.None"/> on success and
        /// while <see cref="RequiresSecretLossConfirmation"/> is set.
        /// </summary>
        public SettingsSaveFailureKind FailureKind { get; }

        /// <summary>
        /// Text that is safe to show an administrator.
        /// </summary>
        public string UserMessage { get; }

        /// <summary>
        /// Non blocking observations about a successful import. Cannot be null.
        /// </summary>
        public IReadOnlyList<string> Warnings { get; }

        /// <summary>
        /// The HTTP status code, when one was returned.
        /// </summary>
        public int? StatusCode { get; }

        /// <summary>
        /// The detail the service returned with the failure, when there was one.
        /// </summary>
        public string ServerMessage { get; }

        /// <summary>
        /// Blank and whitespace-only warnings are dropped here, so only text worth showing reaches
        /// Warnings.
        /// </summary>
        public static SettingsImportResult Succeeded(IEnumerable<string> warnings = null, int droppedSecretCount = 0)
        {
            return new SettingsImportResult(
                success: true,
                requiresSecretLossConfirmation: false,
                droppedSecretCount: droppedSecretCount,
                failureKind: SettingsSaveFailureKind.None,
                userMessage: null,
                warnings: warnings?.Where(warning => !string.IsNullOrWhiteSpace(warning)).ToList());
        }

        /// <summary>
        /// The file decrypted only partially. Nothing has been written yet.
        /// </summary>
        public static SettingsImportResult NeedsSecretLossConfirmation(int droppedSecretCount)
        {
            // Not a failure: FailureKind stays None and the flow must ask the operator before
            // writing.
            return new SettingsImportResult(
                success: false,
                requiresSecretLossConfirmation: true,
                droppedSecretCount: droppedSecretCount,
                failureKind: SettingsSaveFailureKind.None,
                userMessage: BuildConfirmationMessage(droppedSecretCount));
        }

        public static SettingsImportResult Failed(
            SettingsSaveFailureKind failureKind = SettingsSaveFailureKind.Unknown,
            string userMessage = null,
            int? statusCode = null,
            string serverMessage = null)
        {
            return new SettingsImportResult(
                success: false,
                requiresSecretLossConfirmation: false,
                droppedSecretCount: 0,
                failureKind: failureKind,
                userMessage: userMessage,
                statusCode: statusCode,
                serverMessage: serverMessage);
        }

        /// <summary>
        /// Builds a failed result from the HTTP status code and response body the service returned.
        /// </summary>
        public static SettingsImportResult FromStatusCode(int statusCode, string responseBody)
        {
            // Reuses the save mapping so import and save report the same status codes in the same
            // words.
            var saveResult = SettingsSaveResult.FromStatusCode(statusCode, responseBody);
            return Failed(saveResult.FailureKind, saveResult.UserMessage, saveResult.StatusCode, saveResult.ServerMessage);
        }

        /// <summary>
        /// The wording shown before importing a file this installation only partially decrypted.
        /// </summary>
        public static string BuildConfirmationMessage(int droppedSecretCount)
        {
            return string.Format(
                CultureInfo.CurrentCulture,
                "This settings file was created by a different RallaTix Publisher installation, so the saved passwords and secrets it contains cannot be decrypted on this machine.{0}{0}" +
                "Importing will apply every other setting and leave {1} empty. You will need to re-enter them and apply the changes.{0}{0}" +
                "Do you want to continue?",
                Environment.NewLine,
                DescribeSecretCount(droppedSecretCount));
        }

        /// <summary>
        /// Non-blocking text for an import that proceeded despite the secrets being unreadable.
        /// </summary>
        public static string BuildDroppedSecretWarning(int droppedSecretCount)
        {
            return string.Format(
                CultureInfo.CurrentCulture,
                "{0} could not be imported because the settings file was encrypted by a different RallaTix Publisher installation. Re-enter them on the relevant tabs, then apply the changes.",
                DescribeSecretCount(droppedSecretCount));
        }

        public string ToLogString()
        {
            // Checked before Success because a confirmation result also has Success false and
            // would otherwise be logged as a failure.
            if (RequiresSecretLossConfirmation)
            {
                return string.Format("Settings import needs confirmation: {0} secret(s) cannot be decrypted with the local keys.", DroppedSecretCount);
            }

            if (!Success)
            {
                var statusText = StatusCode.HasValue ? StatusCode.Value.ToString(CultureInfo.InvariantCulture) : "no response";
                // The service message is preferred over the user text since it carries the
                // server's own detail.
                return string.Format("Settings import failed. Reason: {0}. Status: {1}. Service message: {2}", FailureKind, statusText, ServerMessage ?? UserMessage ?? "(none)");
            }

            // A successful import with dropped secrets is still logged distinctly from a complete
            // one.
            if (DroppedSecretCount != 0)
            {
                return string.Format("Settings imported successfully, dropping {0} secret(s) encrypted by another installation.", DroppedSecretCount);
            }

            return "Settings imported successfully.";
        }

        /// <summary>
        /// True only when the file was written to disk.
        /// </summary>
        public static implicit operator bool(SettingsImportResult result) => result?.Success ?? false;

        /// <summary>
        /// A bare false becomes an Unknown failure with no message or status, so prefer the
        /// explicit factories when detail exists.
        /// </summary>
        public static implicit operator SettingsImportResult(bool success)
        {
            return success ? Succeeded() : Failed(SettingsSaveFailureKind.Unknown);
        }

        private static string DescribeSecretCount(int droppedSecretCount)
        {
            // Only exactly 1 takes the singular; 0 reads "0 password and secret fields".
            return droppedSecretCount == 1
                ? "1 password or secret field"
                : string.Format(CultureInfo.CurrentCulture, "{0} password and secret fields", droppedSecretCount);
        }
    }
}
