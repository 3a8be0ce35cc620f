using AlroRex.Net;
using AlroRex.UI.Services;
using CylaTra;
using TorriLor;
using System.Text.RegularExpressions;
using System;
using System.IO;
using System.Security;
using System.Linq;
using System.Collections.Generic;
using System.ComponentModel.DataAnnotations;

namespace CalteVan.Services.Validation
{
    /// <summary>
    /// Service implementation for data validation in the application
    /// </summary>
    public class ValidationService : IValidationService
    {
        #region User Interface

        /// <summary>
        /// Checks if the given value is a valid GUID or a known placeholder for special values.
        /// </summary>
        public bool IsLikelyGuid(string value)
        {
            if (string.IsNullOrEmpty(value))
                return false;

            // Check for special Graph API placeholder value
            if (value == "#microsoft.graph.groupAssignmentTarget")
                return true;

            // Check for special deleted group placeholder
            if (value.StartsWith("[Deleted Group:", StringComparison.OrdinalIgnoreCase))
                return true;

            // Check if it's a valid GUID
            return Guid.TryParse(value, out _);
        }

        /// <summary>
        /// Validates that a category name is valid
        /// </summary>
        public string ValidateCategoryName(string name)
        {
            if (string.IsNullOrWhiteSpace(name))
                return "Category name cannot be empty.";

            // A double quote is rejected before the length check, so a name with both problems
            // reports the quote.
            if (name.Contains("\""))
                return "The name of the category cannot contain a double-quote.";

            // 255 characters is still allowed; 256 fails.
            if (name.Length > 255)
                return "Category name cannot exceed 255 characters.";

            return null;
        }

        /// <summary>
        /// Validates a value using a custom validation delegate
        /// </summary>
        /// <typeparam name="T">Type to validate</typeparam>
        /// <param name="value">Value to validate</param>
        /// <param name="validator">Custom validation delegate</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateCustom<T>(T value, Func<T, string> validator)
        {
            if (validator == null)
                throw new ArgumentNullException(nameof(validator));

            return validator(value);
        }

        /// <summary>
        /// Validates email addresses separated by comma or semicolon
        /// </summary>
        /// <param name="emails">Email addresses string</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <returns>Error message if invalid; otherwise, null</returns>
        public string ValidateEmailAddresses(string emails, string fieldName = "Email")
        {
            if (string.IsNullOrWhiteSpace(emails))
                return null;

            var emailList = emails.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);
            var emailValidator = new EmailAddressAttribute();

            var invalidEmails = new List<string>();
            foreach (var email in emailList)
            {
                var trimmed = email.Trim();
                if (!emailValidator.IsValid(trimmed))
                {
                    invalidEmails.Add(trimmed);
                }
            }

            // The list of invalid addresses is only tested for being non-empty; the message does
            // not name which addresses failed.
            if (invalidEmails.Any())
            {
                return $"Invalid {fieldName}: Validate that email addresses are formatted correctly and comma-separated.";
            }

            return null;
        }

        /// <summary>
        /// Validates that a folder path is valid
        /// </summary>
        /// <param name="path">Folder path to validate</param>
        /// <param name="mustExist">Whether the folder must exist</param>
        /// <param name="allowEmpty">Whether empty values are allowed</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateFolderPath(string path, bool mustExist = false, bool allowEmpty = false)
        {
            if (string.IsNullOrWhiteSpace(path))
                return allowEmpty ? null : "Folder path cannot be empty";

            // Expand environment variables for runtime validation
            var expandedPath = Environment.ExpandEnvironmentVariables(path);

            // The format check runs on the unexpanded path while the existence check uses the
            // expanded one, so a path holding %VAR% tokens passes or fails the format check on its
            // literal text.
            if (!FileSystem.IsValidFolderPath(path))
                return "Please specify a valid folder path";

            // This only reports a missing folder when mustExist is true; the message tells the
            // user the folder will be created rather than blocking them.
            if (mustExist && !Directory.Exists(expandedPath))
                return "The folder does not exist. Continuing will result in the creation of this folder";

            return null;
        }

        /// <summary>
        /// Validates that a string is in valid GUID format
        /// </summary>
        public string ValidateGuidFormat(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return "GUID cannot be empty";

            if (!Guid.TryParse(value, out _))
                return "Invalid GUID format";

            return null;
        }

        /// <summary>
        /// Validates that a string is not a PAC or DAT file path
        /// </summary>
        /// <param name="url">URL string to validate</param>
        /// <returns>Error message if URL is a PAC/DAT file; otherwise, null</returns>
        public string ValidateNotPacFile(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
                return null;

            // The extension check is on the raw string end, so a URL with a query string after
            // ".pac" is not caught.
            var isPacFile = url.EndsWith(".pac", StringComparison.InvariantCultureIgnoreCase) ||
                           url.EndsWith(".dat", StringComparison.InvariantCultureIgnoreCase);

            if (isPacFile)
                return "PAC/DAT files are not supported. Please specify a direct proxy URL";

            return null;
        }

        /// <summary>
        /// Validates optional email addresses (empty is allowed)
        /// </summary>
        /// <param name="emails">Email addresses to validate</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <returns>Error message if invalid; otherwise, null</returns>
        public string ValidateOptionalEmailAddresses(string emails, string fieldName = "Email")
        {
            if (string.IsNullOrWhiteSpace(emails))
                return null; // Empty is allowed

            // ValidateEmailAddresses also returns null for empty input, so this adds no separate
            // rule.
            return ValidateEmailAddresses(emails, fieldName);
        }

        /// <summary>
        /// Validates that a value is not null or empty (for strings) or null (for nullable and reference types)
        /// </summary>
        public string ValidateRequired<T>(T value, string fieldName = "Field")
        {
            // Special handling for strings - check for null or whitespace
            if (typeof(T) == typeof(string))
            {
                var stringValue = value as string;
                if (string.IsNullOrWhiteSpace(stringValue))
                    return $"{fieldName} is required";
                return null;
            }

            var type = typeof(T);

            // Handle nullable types first
            if (type.IsGenericType && type.GetGenericTypeDefinition() == typeof(Nullable<>))
            {
                if (value == null)
                {
                    // A null nullable number or date usually means the input text did not parse,
                    // so the message names the expected type rather than only saying it is
                    // required.
                    var underlyingType = Nullable.GetUnderlyingType(type);
                    if (underlyingType == typeof(int))
                        return $"{fieldName} must be a valid integer number (not alphanumeric or empty)";
                    else if (underlyingType == typeof(decimal) || underlyingType == typeof(double) || underlyingType == typeof(float))
                        return $"{fieldName} must be a valid number";
                    else if (underlyingType == typeof(DateTime))
                        return $"{fieldName} must be a valid date";
                    return $"{fieldName} is required";
                }
                return null; // Has a value, valid
            }

            // Handle reference and value types (non-nullable)
            if (type.IsValueType)
            {
                // Value types: empty/default values are valid
                return null;
            }
            else
            {
                // Reference types: null check only
                return value == null ? $"{fieldName} is required" : null;
            }
        }

        /// <summary>
        /// Validates email addresses using comma or semicolon separation (raw user input)
        /// </summary>
        /// <param name="emails">Raw email addresses string</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <param name="allowMultiple">Whether multiple email addresses are allowed</param>
        /// <returns>Error message if invalid; otherwise, null</returns>
        public string ValidateRequiredEmailAddresses(string emails, string fieldName = "Email", bool allowMultiple = true)
        {
            if (string.IsNullOrWhiteSpace(emails))
                return $"{fieldName} is required";

            // Split by comma or semicolon and trim whitespace
            var emailList = emails.Split(new[] { ',', ';' }, StringSplitOptions.RemoveEmptyEntries);

            // Check if multiple emails when not allowed
            if (!allowMultiple && emailList.Length > 1)
            {
                return $"{fieldName} must be a single email address (found {emailList.Length})";
            }

            var emailValidator = new EmailAddressAttribute();

            // Validate each email
            var invalidEmails = new List<string>();
            foreach (var email in emailList)
            {
                var trimmed = email.Trim();
                if (!emailValidator.IsValid(trimmed))
                {
                    invalidEmails.Add(trimmed);
                }
            }

            // The Sender field drops the "comma-separated" hint from the message, matching the
            // single-address case.
            if (invalidEmails.Any() && fieldName == "Sender")
            {
                return $"Invalid {fieldName}: Validate that email addresses are formatted correctly.";
            }
            else if (invalidEmails.Any())
            {
                return $"Invalid {fieldName}: Validate that email addresses are formatted correctly and comma-separated.";
            }

            return null;
        }

        /// <summary>
        /// Validates that a return code is not null and not duplicated in the provided collection
        /// </summary>
        /// <param name="code">Return code to validate</param>
        /// <param name="allCodes">Collection of all return codes</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateReturnCode(int? code, IEnumerable<int?> allCodes, string fieldName = "Return code")
        {
            if (code == null)
                return $"{fieldName} is required";

            // Counts only entries with a value equal to code, nulls never match. The collection is
            // expected to include the code being checked, so one match is the entry itself and
            // only two or more report a duplicate. allCodes must not be null, unlike
            // ValidateUnique.
            int count = allCodes.Count(c => c.HasValue && c.Value == code.Value);
            if (count > 1)
                return $"{fieldName} {code.Value} is duplicated";

            return null;
        }

        /// <summary>
        /// Validates that a value is unique within a collection
        /// </summary>
        /// <typeparam name="T">Type to validate</typeparam>
        /// <param name="value">Value to validate</param>
        /// <param name="collection">Collection to check against</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateUnique<T>(T value, IEnumerable<T> collection, string fieldName = "Field")
        {
            if (collection == null)
                return null;

            var list = collection.ToList();
            // The collection is expected to contain the value itself, so a count of 1 is the value
            // matching its own entry and passes; 2 or more fails. Example: value 5 in [5, 3, 5]
            // gives a count of 2 and an error. Uses the type's default equality, so strings
            // compare case-sensitively.
            int matchCount = list.Count(item => EqualityComparer<T>.Default.Equals(item, value));

            return (matchCount > 1) ? $"{fieldName} must be unique (found {matchCount} times)" : null;
        }

        /// <summary>
        /// Validates that a string is a properly formed URL
        /// </summary>
        /// <param name="url">URL string to validate</param>
        /// <param name="allowEmpty">Whether empty values are allowed</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateUrl(string url, bool allowEmpty = false)
        {
            if (string.IsNullOrWhiteSpace(url))
                return allowEmpty ? null : "URL cannot be empty";

            // Handle masked values - they represent valid existing values
            if (url == "••••••••••••••••••••••••••••••••")
                return null;

            if (!url.IsUrl())
                return "Please specify a valid URL (e.g., http://example.com)";

            return null;
        }

        /// <summary>
        /// Validates that a URL can be reached via HTTP connection test
        /// </summary>
        /// <param name="url">URL to test connection to</param>
        /// <returns>Error message if connection fails; otherwise, null</returns>
        public string ValidateUrlConnection(string url)
        {
            if (string.IsNullOrWhiteSpace(url))
                return "URL cannot be empty";

            try
            {
                // Only absolute URIs are accepted; a relative address such as "proxy:8080" without
                // a scheme may parse differently or fail here.
                if (!Uri.TryCreate(url, UriKind.Absolute, out var uri))
                    return "Invalid URL format";

                if (!NetUtil.TestHttpConnectionToTimestampServer(uri))
                    return "Unable to connect to URL";

                return null;
            }
            catch (Exception ex)
            {
                return $"Connection test failed: {ex.Message}";
            }
        }

        /// <summary>
        /// Validates that a string can be parsed as an integer
        /// </summary>
        /// <param name="value">Value to validate as integer</param>
        /// <param name="fieldName">Field name for error messages</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateInteger(string value, string fieldName = "Field")
        {
            // Empty is treated as valid here; callers needing a value must also use
            // ValidateRequired.
            if (string.IsNullOrWhiteSpace(value))
                return null;

            // TryParse uses the current culture and rejects values outside the int range, such as
            // "3000000000".
            if (!int.TryParse(value, out _))
                return $"{fieldName} must be a valid integer number (not alphanumeric or empty)";

            return null;
        }

        /// <summary>
        /// Validates that a file path is valid and optionally checks if the file exists
        /// </summary>
        /// <param name="path">File path to validate</param>
        /// <param name="allowEmpty">Whether empty values are allowed</param>
        /// <param name="skipExistenceCheck">Skip file existence check (useful for SMB/UNC paths with limited permissions)</param>
        /// <returns>Error message if validation fails; otherwise, null</returns>
        public string ValidateFilePath(string path, bool allowEmpty = false, bool skipExistenceCheck = false)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                return allowEmpty ? null : "File path cannot be empty";
            }

            string normalizedPath;
            try
            {
                // Path.GetFullPath handles both local and UNC paths without requiring file existence
                normalizedPath = Path.GetFullPath(path);
            }
            catch (ArgumentException)
            {
                return "Invalid path format. Path contains invalid characters or format";
            }
            catch (SecurityException)
            {
                return "Access denied. Insufficient permissions to access the path";
            }
            catch (NotSupportedException)
            {
                return "Invalid path format. Path format is not supported";
            }
            catch (PathTooLongException)
            {
                return "Path is too long. Maximum path length exceeded";
            }
            catch (Exception ex)
            {
                return $"Invalid path: {ex.Message}";
            }

            // Check if this is a UNC path
            bool isUncPath = normalizedPath.StartsWith(@"\\");
            
            if (isUncPath)
            {
                // Validate UNC path format: \\server\share\path
                string[] uncParts = normalizedPath.Substring(2).Split(new[] { '\\' }, StringSplitOptions.RemoveEmptyEntries);
                // At least a server and a share segment are required: \\server\share passes with 2
                // parts, while \\server alone gives 1 part and fails.
                if (uncParts.Length < 2)
                {
                    return "Invalid UNC path format. Expected: \\\\server\\share\\path";
                }
            }

            try
            {
                // skipExistenceCheck is used for SMB/UNC paths where the account in use may not have
                // permissions to verify file existence locally
                if (!skipExistenceCheck && !File.Exists(normalizedPath))
                {
                    return "The file does not exist. Continuing will result in an error during packaging";
                }
            }
            catch (UnauthorizedAccessException)
            {
                return isUncPath 
                    ? "Access denied to UNC path. Verify permissions or ensure the path is accessible from target machines"
                    : "Access denied. Verify permissions to access the path";
            }
            catch (IOException ex) when (isUncPath)
            {
                // UNC paths can throw IOException when network/share is unavailable
                return $"Network or I/O error accessing UNC path: {ex.Message}";
            }
            catch (Exception ex)
            {
                return isUncPath ? $"Unable to verify UNC path: {ex.Message}" : $"Unable to verify file path: {ex.Message}";
            }

            return null;
        }

        #endregion User Interface
    }
}
