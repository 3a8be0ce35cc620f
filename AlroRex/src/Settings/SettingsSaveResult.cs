using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace AlroRex.Settings
{
    /// <summary>
    ///     The outcome of attempting to save the RallaTix configuration through the
    ///     Publishing Service.
    ///
    ///     Callers need to know *why* a save failed, because the correct recovery
    ///     action is different for each cause (fix credentials, run as administrator, investigate
    ///     the service, and so on).
    ///
    ///     This type exposes implicit conversions to and from <see langword="bool" />, so existing
    ///     <see langword="if" /> checks keep working unchanged.
    /// </summary>
    public sealed class SettingsSaveResult
    {
        private const string GenericFailureMessage = "Settings could not be saved. Check the RallaTix log for details.";

        /// <summary>
        /// Every public factory funnels through here, so Warnings is never null and callers can
        /// read Count without a null check.
        /// </summary>
        private SettingsSaveResult(bool success, SettingsSaveFailureKind failureKind, int? statusCode, string serverMessage, string userMessage, IReadOnlyList<string> warnings = null)
        {
            Success = success;
            FailureKind = failureKind;
            StatusCode = statusCode;
            ServerMessage = serverMessage;
            UserMessage = userMessage;
            // An empty array rather than null keeps ToLogString and any caller iteration safe when
            // no warnings were passed.
            Warnings = warnings ?? Array.Empty<string>();
        }

        public bool Success { get; }

        public SettingsSaveFailureKind FailureKind { get; }

        public int? StatusCode { get; }

        /// <summary>
        ///     The message returned by the Publishing Service, with any JSON error envelope
        ///     already unwrapped. May be <see langword="null" />.
        /// </summary>
        public string ServerMessage { get; }

        /// <summary>
        ///     A message suitable for showing directly to an administrator.
        /// </summary>
        public string UserMessage { get; }

        /// <summary>
        ///     Non blocking problems encountered while building the payload, for example a hidden
        ///     password that could not be resolved.
        /// </summary>
        public IReadOnlyList<string> Warnings { get; }

        /// <summary>
        /// Blank or whitespace warnings are dropped, so a success built from { "", " " } reports
        /// zero warnings and logs the plain success line.
        /// </summary>
        public static SettingsSaveResult Succeeded(IEnumerable<string> warnings = null)
        {
            return new SettingsSaveResult(
                true,
                SettingsSaveFailureKind.None,
                null,
                null,
                null,
                warnings?.Where(warning => !string.IsNullOrWhiteSpace(warning)).ToList());
        }

        /// <summary>
        /// An explicit userMessage wins; otherwise the message is built from the kind, status and
        /// server text, so a caller-supplied message is never combined with the stock wording.
        /// </summary>
        public static SettingsSaveResult Failed(SettingsSaveFailureKind failureKind, string serverMessage = null, int? statusCode = null, string userMessage = null)
        {
            return new SettingsSaveResult(
                false,
                failureKind,
                statusCode,
                serverMessage,
                userMessage ?? BuildUserMessage(failureKind, statusCode, serverMessage));
        }

        /// <summary>
        ///     Classifies an HTTP response (or transport error) from the settings endpoint.
        /// </summary>
        public static SettingsSaveResult FromStatusCode(int statusCode, string responseBody)
        {
            SettingsSaveFailureKind failureKind;

            // Only the listed codes are classified; any other status, including other 5xx codes
            // such as 504, falls to Unknown and gets the generic message with the status code
            // appended.
            switch (statusCode)
            {
                case 400:
                case 422:
                    failureKind = SettingsSaveFailureKind.ValidationFailed;
                    break;
                case 401:
                case 403:
                    failureKind = SettingsSaveFailureKind.NotAuthorized;
                    break;
                case 404:
                case 405:
                    failureKind = SettingsSaveFailureKind.EndpointNotFound;
                    break;
                case 409:
                    failureKind = SettingsSaveFailureKind.Conflict;
                    break;
                case 500:
                case 502:
                case 503:
                    failureKind = SettingsSaveFailureKind.PersistFailed;
                    break;
                default:
                    failureKind = SettingsSaveFailureKind.Unknown;
                    break;
            }

            // The body is cleaned before classification is stored, so ServerMessage never holds a
            // raw JSON envelope or more than 500 characters plus an ellipsis.
            return Failed(failureKind, CleanServerMessage(responseBody), statusCode);
        }

        /// <summary>
        ///     Builds the refusal returned when more than one saved webhook URL could not be matched to a
        ///     webhook list entry, or when a label could not be matched at all. User facing and safe to log
        ///     because it names webhook labels, which are not secrets, and never URLs, query strings or
        ///     Authorization header values.
        /// </summary>
        public static SettingsSaveResult WebhookMergeFailed(IEnumerable<string> webhookLabels)
        {
            string message = BuildWebhookMergeMessage(webhookLabels);

            // The same text is passed as both server and user message so BuildUserMessage is
            // bypassed and the administrator sees the label list without the "Settings could not
            // be saved:" prefix being added twice.
            return Failed(
                SettingsSaveFailureKind.ValidationFailed,
                message,
                400,
                message);
        }

        /// <summary>
        ///     Builds the user facing message used when a hidden saved password or secret could not be
        ///     carried into the new configuration. The counterpart of
        ///     <see cref="BuildWebhookMergeMessage" /> for connection management and notification channel
        ///     passwords.
        ///
        ///     User facing and safe to log: the names are configuration labels or field names, never
        ///     credential values.
        /// </summary>
        public static string BuildSecretMergeMessage(IEnumerable<string> secretNames)
        {
            // Null input, blank names and case-insensitive duplicates are removed first, so "Smtp"
            // and "SMTP" count as one and the singular wording is chosen.
            List<string> names = (secretNames ?? Enumerable.Empty<string>())
                .Where(name => !string.IsNullOrWhiteSpace(name))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            // With no usable names the message cannot list anything, so a generic wording is
            // returned instead of an empty quoted list.
            if (names.Count == 0)
            {
                return "Settings could not be saved because a hidden password or secret no longer matched its saved " +
                       "connection details. Re-enter the password or secret for the changed connection, then apply " +
                       "the changes again.";
            }

            string quoted = string.Join(", ", names.Select(name => $"'{name}'"));

            // One name gives "does ... it"; two or more give "values do ... them", e.g. 'A', 'B'
            // yields "values do no longer matched".
            return $"Settings could not be saved because the following hidden password or secret " +
                   $"{(names.Count == 1 ? "does" : "values do")} no longer matched the saved connection details: {quoted}. " +
                   $"Re-enter {(names.Count == 1 ? "it" : "them")} for the changed connection, then apply the changes again.";
        }

        public static string BuildWebhookMergeMessage(IEnumerable<string> webhookLabels)
        {
            // Same normalisation as secret names: null, blank and case-insensitive duplicate
            // labels are discarded before counting.
            List<string> labels = (webhookLabels ?? Enumerable.Empty<string>())
                .Where(label => !string.IsNullOrWhiteSpace(label))
                .Distinct(StringComparer.OrdinalIgnoreCase)
                .ToList();

            if (labels.Count == 0)
            {
                return "Settings could not be saved because a saved webhook URL could not be matched to the webhook " +
                       "list. Give each webhook a unique label and re-enter its URL on the Notifications tab, then " +
                       "apply the changes again.";
            }

            string quoted = string.Join(", ", labels.Select(label => $"'{label}'"));

            // The plural "s" is appended only for two or more labels, e.g. one label gives
            // "webhook" and two give "webhooks".
            return $"Settings could not be saved because the saved URL for the following webhook" +
                   $"{(labels.Count == 1 ? string.Empty : "s")} could not be matched: {quoted}. This happens when " +
                   $"webhooks share a label or when more than one renamed webhook still has a hidden URL. Give each " +
                   $"webhook a unique label and re-enter its URL on the Notifications tab, then apply the changes " +
                   $"again.";
        }

        /// <summary>
        ///     Safe to write to the log: contains the failure classification and any service supplied
        ///     reason, neither of which can hold secrets. The request body is never included.
        /// </summary>
        public string ToLogString()
        {
            if (Success)
            {
                // Warnings are joined with a single space, so each warning should carry its own
                // sentence punctuation.
                return Warnings.Count == 0
                    ? "Settings saved successfully."
                    : $"Settings saved successfully with {Warnings.Count} warning(s): {string.Join(" ", Warnings)}";
            }

            // A missing status code means no HTTP response was received, logged as "no response";
            // invariant culture keeps the number free of locale formatting.
            string status = StatusCode.HasValue ? StatusCode.Value.ToString(CultureInfo.InvariantCulture) : "no response";

            return $"Settings save failed. Reason: {FailureKind}. Status: {status}. Service message: {ServerMessage ?? "(none)"}";
        }

        public static implicit operator bool(SettingsSaveResult result)
        {
            // A null result converts to false, so an unassigned result reads as a failed save
            // rather than throwing.
            return result?.Success ?? false;
        }

        public static implicit operator SettingsSaveResult(bool success)
        {
            // Converting false yields Unknown with no status or server message, so the
            // administrator gets only the generic text.
            return success ? Succeeded() : Failed(SettingsSaveFailureKind.Unknown);
        }

        private static string BuildUserMessage(SettingsSaveFailureKind failureKind, int? statusCode, string serverMessage)
        {
            switch (failureKind)
            {
                // A success has no user message; an empty string is returned so a misuse of Failed
                // with None shows nothing.
                case SettingsSaveFailureKind.None:
                    return string.Empty;
                case SettingsSaveFailureKind.ServiceUnreachable:
                    return "Settings could not be saved because the RallaTix Publishing Service did not respond. " +
                           "Confirm the service is running on this machine and that the configuration API port is " +
                           "reachable, then try again." + AppendDetail(serverMessage);
                case SettingsSaveFailureKind.NotAuthorized:
                    return "Settings could not be saved because your account is not permitted to change them. " +
                           "Saving settings requires local administrator rights or membership of the RallaTix " +
                           "settings write group." + AppendDetail(serverMessage);
                case SettingsSaveFailureKind.EndpointNotFound:
                    return "Settings could not be saved because the RallaTix Publishing Service does not provide " +
                           "the save endpoint. This normally means the service is an older version than this " +
                           "application. Update the service, then try again." + AppendDetail(serverMessage);
                case SettingsSaveFailureKind.ValidationFailed:
                    // Validation messages come from the service and are shown as the whole reason,
                    // unlike other kinds which append the detail after stock text.
                    return string.IsNullOrWhiteSpace(serverMessage)
                        ? "Settings could not be saved because the RallaTix Publishing Service rejected them. " +
                          "Check the RallaTix log for details."
                        : "Settings could not be saved: " + serverMessage;
                case SettingsSaveFailureKind.PersistFailed:
                    return "Settings could not be written to disk by the RallaTix Publishing Service. The settings " +
                           "file may be locked, read only, or the service account may not have permission to write " +
                           "to the installation folder." + AppendDetail(serverMessage);
                case SettingsSaveFailureKind.Conflict:
                    return "Settings could not be saved because another session changed them after you opened this " +
                           "window. Your unsaved changes have been kept - reload the latest settings, re-apply your " +
                           "changes, then save again." + AppendDetail(serverMessage);
                default:
                    // Unknown and any unlisted kind also show the status code, since there is no
                    // specific guidance to give.
                    return GenericFailureMessage + AppendDetail(serverMessage) + AppendStatus(statusCode);
            }
        }

        private static string AppendDetail(string serverMessage)
        {
            return string.IsNullOrWhiteSpace(serverMessage)
                ? string.Empty
                : $"{Environment.NewLine}{Environment.NewLine}Service reported: {serverMessage}";
        }

        private static string AppendStatus(int? statusCode)
        {
            return statusCode.HasValue
                ? $"{Environment.NewLine}{Environment.NewLine}Status code: {statusCode.Value.ToString(CultureInfo.InvariantCulture)}"
                : string.Empty;
        }

        /// <summary>
        ///     Pulls a human readable reason out of a response body. ASP.NET Web API wraps validation
        ///     failures in a JSON error envelope ({"Message":"...","ModelState":{...}}), which would
        ///     otherwise leak raw JSON into an error dialog.
        /// </summary>
        private static string CleanServerMessage(string responseBody)
        {
            if (string.IsNullOrWhiteSpace(responseBody))
            {
                return null;
            }

            string message = responseBody.Trim();

            // Only bodies that start with a brace are treated as an object envelope; anything else
            // is kept as plain text apart from quote trimming.
            if (message.StartsWith("{", StringComparison.Ordinal))
            {
                try
                {
                    JObject json = JObject.Parse(message);
                    // "Message", then "message", then "ExceptionMessage" are tried in order; the
                    // first non-null wins.
                    string extracted = json.Value<string>("Message")
                                       ?? json.Value<string>("message")
                                       ?? json.Value<string>("ExceptionMessage");

                    // ModelState maps each field to an array of errors; all non-blank errors from
                    // every field are flattened in order.
                    List<string> modelErrors = json["ModelState"]?.Children<JProperty>()
                        .SelectMany(property => property.Value.Values<string>())
                        .Where(error => !string.IsNullOrWhiteSpace(error))
                        .ToList();

                    // Field errors replace the envelope message when present, because they say
                    // which value was rejected.
                    if (modelErrors is { Count: > 0 })
                    {
                        extracted = string.Join(" ", modelErrors);
                    }

                    // If no usable text was extracted, the trimmed raw body is kept rather than
                    // returning nothing.
                    if (!string.IsNullOrWhiteSpace(extracted))
                    {
                        message = extracted.Trim();
                    }
                }
                catch (JsonException)
                {
                    // Not valid JSON after all; fall through and use the body as sent.
                }
            }
            else if (message.StartsWith("\"", StringComparison.Ordinal))
            {
                // A handler may return a bare string, which Web API serialises as a JSON string
                // literal. Strip the quotes rather than showing them to the administrator.
                try
                {
                    string extracted = JsonConvert.DeserializeObject<string>(message);
                    if (!string.IsNullOrWhiteSpace(extracted))
                    {
                        message = extracted.Trim();
                    }
                }
                catch (JsonException)
                {
                    // Not valid JSON after all; fall through and use the body as sent.
                }
            }

            // Removes stray leading or trailing quotes left on plain or unparsed bodies.
            message = message.Trim('"');

            // Caps the text at 500 characters, e.g. a 620-character body becomes its first 500
            // characters plus "...", so a dialog is not flooded.
            return message.Length <= 500 ? message : message.Substring(0, 500) + "...";
        }
    }
}
