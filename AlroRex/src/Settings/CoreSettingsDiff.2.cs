/*
 * Compare reflects over the CoreSettings properties and skips ignored names, indexers and getters
 * that throw. Each remaining property is treated as simple or complex. Simple values are compared
 * with Equals and formatted as text, masked when IsSecret matches. Complex values are compared by
 * collection count and then by JSON, and are reported only as an item count or "(set)". The lookup
 * sets and serializer settings are static and are only read after they are initialised.
 */
using Newtonsoft.Json;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using AlroRex.Audit;

namespace AlroRex.Settings
{
    /// <summary>
    /// Builds a list of human-readable changes between two <see cref="CoreSettings"/> instances.
    ///
    /// The diff runs over every public, readable, non-indexed property of <see cref="CoreSettings"/> and
    /// emits one <see cref="AuditChange"/> per difference it finds. Secrets are masked at this stage so the
    /// resulting list is safe to store and display as-is.
    /// </summary>
    public static class CoreSettingsDiff
    {
        private const string Empty = "(empty)";
        private const string Redacted = "***";

        // Secrets are recognized both by an exact property name and by a name fragment.
        private static readonly HashSet<string> _secretProperties = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "ProxyPassword",
            "SmtpPassword",
            "OAuthClientSecret",
            "SqlPassword",
            "SmsPassword",
            "SmsSiteId",
            "SmsSiteIdEncrypted",
            "ScanSccmPassword",
            "EncryptionKey",
            "InitializationVector",
            "LicenseKey",
        };

        /// <summary>
        /// Matching is a case-insensitive substring test, so a property such as ApiTokenValue
        /// counts as secret through "token" even though it is not in the exact-name set.
        /// </summary>
        private static readonly string[] _secretNameFragments =
        {
            "password",
            "secret",
            "apikey",
            "credential",
            "token",
            "privatekey",
        };

        // Properties that only ever hold runtime state and would otherwise show up as noise.
        private static readonly HashSet<string> _ignoredProperties = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
        {
            "SettingsPath",
            "LastSyncSheduleState",
            "TotalCatalogCVECount",
            "TotalCVECount",
            "TotalWsusCVECount",
            "UnknownCVEs",
            "CveToImport",
        };

        /// <summary>
        /// Ignoring reference loops keeps cyclic object graphs from throwing during serialization.
        /// Dropping nulls makes a member that is null and a member that is absent produce the same
        /// JSON.
        /// </summary>
        private static readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
        {
            ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
            NullValueHandling = NullValueHandling.Ignore,
        };

        public static IReadOnlyList<AuditChange> Compare(CoreSettings oldSettings, CoreSettings newSettings)
        {
            var changes = new List<AuditChange>();
            // If either side is null the method returns an empty list rather than reporting every
            // property as changed.
            if (oldSettings == null || newSettings == null)
            {
                return changes;
            }

            var properties = typeof(CoreSettings).GetProperties(BindingFlags.Public | BindingFlags.Instance);
            foreach (var property in properties)
            {
                // Indexers are skipped because GetValue without index arguments would throw for
                // them.
                if (!property.CanRead || property.GetIndexParameters().Length > 0)
                {
                    continue;
                }

                if (_ignoredProperties.Contains(property.Name))
                {
                    continue;
                }

                object oldValue;
                object newValue;
                try
                {
                    oldValue = property.GetValue(oldSettings);
                    newValue = property.GetValue(newSettings);
                }
                catch
                {
                    // A getter that throws on either instance causes that property to be skipped
                    // silently rather than failing the whole diff.
                    continue;
                }

                // When only one side is null the property falls through, and the null side is
                // later shown as "(empty)".
                if (oldValue == null && newValue == null)
                {
                    continue;
                }

                var isSecret = IsSecret(property.Name);
                if (IsSimple(property.PropertyType))
                {
                    if (!AreEqual(oldValue, newValue))
                    {
                        changes.Add(new AuditChange(property.Name, FormatSimple(oldValue, isSecret), FormatSimple(newValue, isSecret), isSecret));
                    }
                }
                else if (HasComplexChange(oldValue, newValue))
                {
                    // Secrets nested inside collections (for example a webhook URL) cannot be reliably
                    // located to mask, so a changed collection is summarized rather than listed.
                    changes.Add(new AuditChange(property.Name, DescribeComplex(oldValue), DescribeComplex(newValue), isSecret));
                }
            }

            return changes;
        }

        private static bool IsSecret(string propertyName)
        {
            if (_secretProperties.Contains(propertyName))
            {
                return true;
            }

            return _secretNameFragments.Any(fragment =>
                propertyName.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0);
        }

        private static bool IsSimple(Type type)
        {
            // Nullable types are unwrapped first, so an int? property counts as simple just like
            // int.
            var underlying = Nullable.GetUnderlyingType(type) ?? type;
            return underlying.IsPrimitive
                   || underlying.IsEnum
                   || underlying == typeof(string)
                   || underlying == typeof(decimal)
                   || underlying == typeof(DateTime)
                   || underlying == typeof(DateTimeOffset)
                   || underlying == typeof(TimeSpan)
                   || underlying == typeof(Guid);
        }

        private static bool AreEqual(object a, object b)
        {
            if (a == null && b == null)
            {
                return true;
            }

            if (a == null || b == null)
            {
                return false;
            }

            // Equals is used instead of == because the values are boxed: two boxed 5s are
            // different references but are equal by Equals.
            return a.Equals(b);
        }

        private static string FormatSimple(object value, bool isSecret)
        {
            if (value == null)
            {
                return Empty;
            }

            // An empty or null secret string shows "(empty)" rather than "***", so setting or
            // clearing a password remains visible in the audit.
            if (value is string text)
            {
                if (string.IsNullOrEmpty(text))
                {
                    return Empty;
                }
                return isSecret ? Redacted : text;
            }

            if (isSecret)
            {
                return Redacted;
            }

            // Invariant culture keeps the output the same on every machine; for example 1.5 is
            // written as "1.5" and never as "1,5".
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        private static bool HasComplexChange(object oldValue, object newValue)
        {
            // A count check is cheaper than serializing both values.
            if (oldValue is ICollection oldCollection && newValue is ICollection newCollection
                && oldCollection.Count != newCollection.Count)
            {
                return true;
            }

            try
            {
                // A null side stays a null string, so null compared with any serialized object is
                // unequal and reported as a change.
                var oldJson = oldValue == null ? null : JsonConvert.SerializeObject(oldValue, _jsonSettings);
                var newJson = newValue == null ? null : JsonConvert.SerializeObject(newValue, _jsonSettings);
                return !string.Equals(oldJson, newJson, StringComparison.Ordinal);
            }
            catch
            {
                // If serialization fails, reference comparison is the fallback, so any two
                // distinct instances are reported as changed even when their contents match.
                return !ReferenceEquals(oldValue, newValue);
            }
        }

        private static string DescribeComplex(object value)
        {
            if (value == null)
            {
                return Empty;
            }

            if (value is ICollection collection)
            {
                return string.Format("{0} item(s)", collection.Count);
            }

            // Enumerables that are not collections are counted by enumerating them in full.
            // Strings are excluded so they are never described as a count of characters.
            if (value is IEnumerable enumerable && !(value is string))
            {
                var count = enumerable.Cast<object>().Count();
                return string.Format("{0} item(s)", count);
            }

            // Any other non-null object is summarized as "(set)", so its contents never appear in
            // the audit.
            return "(set)";
        }
    }
}
