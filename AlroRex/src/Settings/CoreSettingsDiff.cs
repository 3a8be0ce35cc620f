/*
 * Builds an audit list of property changes between two CoreSettings objects by reflecting over
 * their public instance properties. Simple values (primitives, enums, strings and a few value
 * types) are compared with Equals and rendered as text. Everything else is compared by collection
 * count and JSON, and described only by an item count or a placeholder. Values of secret-looking
 * properties are masked before they reach an AuditChange, and exceptions from getters and from
 * serialization are swallowed.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using AlroRex.Audit;

namespace AlroRex.Settings
{
	/// <summary>
	/// Produces human-readable before/after differences between two CoreSettings instances for the audit log.
	/// </summary>
	public static class CoreSettingsDiff
	{
		private const string Empty = "(empty)";
		private const string Redacted = "***";

		/// <summary>
		/// Names are matched case-insensitively, and IsSecret also checks the fragment list, so a
		/// name only needs to be here if it contains none of those fragments.
		/// </summary>
		private static readonly HashSet<string> _secretProperties = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			nameof(CoreSettings.ProxyPassword),
			nameof(CoreSettings.SmtpPassword),
			nameof(CoreSettings.OAuthClientSecret),
			nameof(CoreSettings.SqlPassword),
			nameof(CoreSettings.SmsPassword),
			nameof(CoreSettings.SmsSiteId),
			nameof(CoreSettings.SmsSiteIdEncrypted),
			nameof(CoreSettings.ScanSccmPassword),
			nameof(CoreSettings.EncryptionKey),
			nameof(CoreSettings.InitializationVector),
			nameof(CoreSettings.LicenseKey)
		};

		private static readonly string[] _secretNameFragments = new[] { "password", "secret", "apikey", "credential", "token", "privatekey" };

		/// <summary>
		/// Compare skips these entirely, so changes to them never appear in the audit.
		/// </summary>
		private static readonly HashSet<string> _ignoredProperties = new HashSet<string>(StringComparer.OrdinalIgnoreCase)
		{
			nameof(CoreSettings.SettingsPath),
			nameof(CoreSettings.LastSyncSheduleState),
			nameof(CoreSettings.TotalCatalogCVECount),
			nameof(CoreSettings.TotalCVECount),
			nameof(CoreSettings.TotalWsusCVECount),
			nameof(CoreSettings.UnknownCVEs),
			nameof(CoreSettings.CveToImport)
		};

		/// <summary>
		/// Reference loops are dropped rather than throwing, and null members are omitted, so the
		/// JSON comparison ignores both.
		/// </summary>
		private static readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
		{
			ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
			NullValueHandling = NullValueHandling.Ignore
		};

		/// <summary>
		/// Compares <paramref name="oldSettings"/> against <paramref name="newSettings"/> and returns one
		/// <see cref="AuditChange"/> per settings property that changed.
		/// </summary>
		public static IReadOnlyList<AuditChange> Compare(CoreSettings oldSettings, CoreSettings newSettings)
		{
			var changes = new List<AuditChange>();
			// A missing side yields an empty list rather than an exception.
			if (oldSettings == null || newSettings == null) return changes;

			var properties = typeof(CoreSettings).GetProperties(BindingFlags.Public | BindingFlags.Instance);
			foreach (var property in properties)
			{
				if (!property.CanRead || property.GetIndexParameters().Length > 0) continue;
				if (_ignoredProperties.Contains(property.Name)) continue;

				object oldValue;
				object newValue;
				try
				{
					oldValue = property.GetValue(oldSettings);
					newValue = property.GetValue(newSettings);
				}
				catch
				{
					// A getter that throws on either instance leaves that property out of the
					// result.
					continue;
				}

				if (oldValue == null && newValue == null) continue;

				bool secret = IsSecret(property.Name);

				if (IsSimple(property.PropertyType))
				{
					if (!AreEqual(oldValue, newValue))
						changes.Add(new AuditChange(property.Name, FormatSimple(oldValue, secret), FormatSimple(newValue, secret), secret));
				}
				else
				{
					if (HasComplexChange(oldValue, newValue))
						changes.Add(new AuditChange(property.Name, DescribeComplex(oldValue), DescribeComplex(newValue), secret));
				}
			}

			return changes;
		}

		private static bool IsSecret(string propertyName)
		{
			if (_secretProperties.Contains(propertyName)) return true;
			// This is a substring match, so a property named ServiceApiKey contains apikey and is
			// treated as secret.
			return _secretNameFragments.Any(fragment => propertyName.IndexOf(fragment, StringComparison.OrdinalIgnoreCase) >= 0);
		}

		private static bool IsSimple(Type type)
		{
			// Unwrapping Nullable<T> sends int? or DateTime? down the simple path like their
			// underlying types.
			Type actual = Nullable.GetUnderlyingType(type) ?? type;
			return actual.IsPrimitive
				|| actual.IsEnum
				|| actual == typeof(string)
				|| actual == typeof(decimal)
				|| actual == typeof(DateTime)
				|| actual == typeof(DateTimeOffset)
				|| actual == typeof(TimeSpan)
				|| actual == typeof(Guid);
		}

		private static bool AreEqual(object a, object b)
		{
			if (a == null && b == null) return true;
			if (a == null || b == null) return false;
			return a.Equals(b);
		}

		private static string FormatSimple(object value, bool isSecret)
		{
			if (value == null) return Empty;
			if (value is string stringValue)
			{
				// Empty strings show as (empty) even for secrets, so the audit reveals that a
				// secret was cleared but never its text.
				if (string.IsNullOrEmpty(stringValue)) return Empty;
				return isSecret ? Redacted : stringValue;
			}
			if (isSecret) return Redacted;
			// Invariant culture keeps numbers and dates the same on every machine locale, for
			// example 1.5 rather than 1,5.
			return Convert.ToString(value, CultureInfo.InvariantCulture);
		}

		private static bool HasComplexChange(object oldValue, object newValue)
		{
			// Collections compare by count first, then structural JSON (cycle-safe).
			if (oldValue is ICollection oldCollection && newValue is ICollection newCollection && oldCollection.Count != newCollection.Count)
				return true;

			// When only one side is null, null is compared with JSON text and the property counts
			// as changed; Compare never passes two nulls.
			try
			{
				string oldJson = oldValue == null ? null : JsonConvert.SerializeObject(oldValue, _jsonSettings);
				string newJson = newValue == null ? null : JsonConvert.SerializeObject(newValue, _jsonSettings);
				return !string.Equals(oldJson, newJson, StringComparison.Ordinal);
			}
			catch
			{
				// On a serialization failure the check falls back to identity, so two distinct
				// instances count as changed even if their contents match.
				return !ReferenceEquals(oldValue, newValue);
			}
		}

		private static string DescribeComplex(object value)
		{
			if (value == null) return Empty;
			// Descriptions carry only counts or (set), never contents, so complex secret values
			// are not exposed.
			if (value is ICollection collection) return $"{collection.Count} item(s)";
			// Strings are excluded even though they enumerate characters; other non-collection
			// sequences are counted by enumerating them.
			if (value is IEnumerable enumerable && !(value is string))
			{
				int count = enumerable.Cast<object>().Count();
				return $"{count} item(s)";
			}
			return "(set)";
		}
	}
}
