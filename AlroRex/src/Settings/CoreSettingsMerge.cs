/*
 * Copies and merges CoreSettings objects. Clone round-trips through the settings' own stream
 * format, and CopyProperties moves named writable properties. MergeSelectionCollections runs a
 * three-way merge: it compares baseline with myPending to find what myPending added, removed or
 * changed, then applies only those differences to target, keeping target entries the baseline
 * never had. Items are matched by key, and equality between values is decided by their JSON.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using Newtonsoft.Json;
using TordeNia;
using TordeNia.Intune;

namespace AlroRex.Settings
{
	public static class CoreSettingsMerge
	{
		public static CoreSettings Clone(CoreSettings settings)
		{
			if (settings == null) return null;

			using (var stream = new MemoryStream())
			{
				settings.SaveToStream(stream);
				// Rewinding is required here; otherwise the constructor would read from the end of
				// the stream and find no data.
				stream.Position = 0;
				// The copy is built with the same crypto provider as the source.
				return new CoreSettings(stream, settings.CryptoProvider);
			}
		}

		/// <summary>
		/// Copies the named top-level read/write CoreSettings properties from source to target.
		/// Read-only members are skipped.
		/// </summary>
		public static IReadOnlyList<string> CopyProperties(CoreSettings source, CoreSettings target, IEnumerable<string> propertyNames)
		{
			var copied = new List<string>();
			if (source == null || target == null || propertyNames == null) return copied;

			// Lookup is case-insensitive, so smtppassword finds SmtpPassword, and the returned
			// list holds the declared property name.
			Dictionary<string, PropertyInfo> properties = typeof(CoreSettings).GetProperties(BindingFlags.Public | BindingFlags.Instance)
				.ToDictionary(property => property.Name, StringComparer.OrdinalIgnoreCase);

			foreach (string name in propertyNames)
			{
				if (string.IsNullOrWhiteSpace(name)) continue;
				if (!properties.TryGetValue(name, out PropertyInfo property)) continue;
				if (!property.CanRead || !property.CanWrite || property.GetIndexParameters().Length > 0) continue;
				try
				{
					// A getter or setter that throws is swallowed and the name is not added, so
					// the returned list holds only properties actually copied.
					property.SetValue(target, property.GetValue(source));
					copied.Add(property.Name);
				}
				catch
				{
				}
			}

			return copied;
		}

		public static readonly IReadOnlyList<string> IdentityMergedCollectionPropertyNames = new[]
		{
			nameof(CoreSettings.UpdatableApplications),
			nameof(CoreSettings.CustomUpdatableApplications),
			nameof(CoreSettings.InstallableApplications),
			nameof(CoreSettings.CustomInstallableApplications),
			nameof(CoreSettings.IntuneTenants)
		};

		private static readonly IReadOnlyList<string> TenantIdentityMergedListPropertyNames = new[]
		{
			nameof(Tenant.EnabledApplications),
			nameof(Tenant.EnabledCustomApplications),
			nameof(Tenant.EnabledUpdates),
			nameof(Tenant.EnabledCustomUpdates),
			nameof(Tenant.EnabledWinGetApplications),
			nameof(Tenant.EnabledWinGetUpdates)
		};

		private static readonly JsonSerializerSettings _jsonSettings = new JsonSerializerSettings
		{
			ReferenceLoopHandling = ReferenceLoopHandling.Ignore,
			NullValueHandling = NullValueHandling.Ignore
		};

		public static IReadOnlyList<string> MergeSelectionCollections(CoreSettings baseline, CoreSettings myPending, CoreSettings target)
		{
			var copied = new List<string>();
			if (baseline == null || myPending == null || target == null) return copied;

			foreach (string propertyName in IdentityMergedCollectionPropertyNames)
			{
				bool changed;
				// Tenants get the field-level MergeTenant callback. The other listed properties
				// are SearchPattern lists whose kept items are replaced whole.
				if (string.Equals(propertyName, nameof(CoreSettings.IntuneTenants), StringComparison.OrdinalIgnoreCase))
				{
					changed = MergeByIdentity(
						baseline.IntuneTenants,
						myPending.IntuneTenants,
						target.IntuneTenants,
						tenant => tenant?.Id,
						MergeTenant);
				}
				else
				{
					PropertyInfo property = typeof(CoreSettings).GetProperty(propertyName, BindingFlags.Public | BindingFlags.Instance);
					// A property that is missing or is not a List<SearchPattern> gives null, which
					// MergeByIdentity treats as nothing to merge.
					var baselineCollection = property?.GetValue(baseline) as List<SearchPattern>;
					var mineCollection = property?.GetValue(myPending) as List<SearchPattern>;
					var targetCollection = property?.GetValue(target) as List<SearchPattern>;

					changed = MergeByIdentity(
						baselineCollection,
						mineCollection,
						targetCollection,
						SearchPatternKey);
				}

				if (changed) copied.Add(propertyName);
			}

			return copied;
		}

		private static object SearchPatternKey(SearchPattern pattern)
		{
			if (pattern == null) return null;

			// Patterns with a ProductId match on (ProductId, ConfigId). Others match on vendor and
			// product, trimmed and upper-cased, so ' abc ' and 'ABC' give the same key.
			if (pattern.ProductId.HasValue)
				return (pattern.ProductId, pattern.ConfigId);

			return (pattern.Vendor?.Trim().ToUpperInvariant(), pattern.Product?.Trim().ToUpperInvariant());
		}

		private static bool MergeByIdentity<T, TKey>(
			List<T> baseline,
			List<T> mine,
			List<T> target,
			Func<T, TKey> keySelector,
			Func<T, T, T, bool> mergeKeptItem = null)
		{
			if (baseline == null || mine == null || target == null) return false;

			// When keys repeat, only the first item is kept.
			Dictionary<TKey, T> baselineByKey = baseline.GroupBy(keySelector).ToDictionary(group => group.Key, group => group.First());
			Dictionary<TKey, T> mineByKey = mine.GroupBy(keySelector).ToDictionary(group => group.Key, group => group.First());
			bool changed = false;

			// A key the baseline had but myPending dropped is deleted from target, while keys the
			// baseline never had stay in target.
			int removed = target.RemoveAll(item =>
			{
				TKey key = keySelector(item);
				return baselineByKey.ContainsKey(key) && !mineByKey.ContainsKey(key);
			});
			changed |= removed > 0;

			for (int index = 0; index < target.Count; index++)
			{
				TKey key = keySelector(target[index]);
				// Only keys present in all three lists are updated. For example, if target holds
				// key K with baseline K=1 and mine K=2, target becomes K=2; with baseline K=1 and
				// mine K=1, target's own value is left alone.
				if (!mineByKey.TryGetValue(key, out T mineItem) || !baselineByKey.TryGetValue(key, out T baselineItem)) continue;
				if (mergeKeptItem != null)
				{
					changed |= mergeKeptItem(baselineItem, mineItem, target[index]);
					continue;
				}
				if (!ItemsEqual(baselineItem, mineItem))
				{
					target[index] = mineItem;
					changed = true;
				}
			}

			// Items in myPending whose key the baseline lacked are appended unless target already
			// has that key. Add returning false also stops a second copy when myPending repeats a
			// key.
			var existing = new HashSet<TKey>(target.Select(keySelector));
			foreach (T item in mine)
			{
				TKey key = keySelector(item);
				if (baselineByKey.ContainsKey(key) || !existing.Add(key)) continue;
				target.Add(item);
				changed = true;
			}

			return changed;
		}

		private static bool MergeTenant(Tenant baseline, Tenant mine, Tenant target)
		{
			if (baseline == null || mine == null || target == null) return false;

			bool changed = false;
			foreach (PropertyInfo property in typeof(Tenant).GetProperties(BindingFlags.Public | BindingFlags.Instance))
			{
				if (!property.CanRead || !property.CanWrite || property.GetIndexParameters().Length > 0) continue;

				if (TenantIdentityMergedListPropertyNames.Contains(property.Name, StringComparer.Ordinal))
				{
					var baselineCollection = property.GetValue(baseline) as List<SearchPattern>;
					var mineCollection = property.GetValue(mine) as List<SearchPattern>;
					var targetCollection = property.GetValue(target) as List<SearchPattern>;

					changed |= MergeByIdentity(
						baselineCollection,
						mineCollection,
						targetCollection,
						SearchPatternKey);
					continue;
				}

				// Id is the match key and is never overwritten.
				if (string.Equals(property.Name, nameof(Tenant.Id), StringComparison.Ordinal)) continue;

				object baselineValue;
				object mineValue;
				object targetValue;
				try
				{
					baselineValue = property.GetValue(baseline);
					mineValue = property.GetValue(mine);
					targetValue = property.GetValue(target);
				}
				catch
				{
					continue;
				}

				// Only fields myPending changed from the baseline are written, and only when
				// target does not already hold that value. Otherwise target keeps its own value,
				// including a change made there separately.
				if (ItemsEqual(baselineValue, mineValue)) continue;
				if (ItemsEqual(targetValue, mineValue)) continue;

				try
				{
					property.SetValue(target, mineValue);
					changed = true;
				}
				catch
				{
				}
			}

			return changed;
		}

		private static bool ItemsEqual(object a, object b)
		{
			if (ReferenceEquals(a, b)) return true;
			if (a == null || b == null) return false;

			try
			{
				string left = JsonConvert.SerializeObject(a, _jsonSettings);
				string right = JsonConvert.SerializeObject(b, _jsonSettings);
				return string.Equals(left, right, StringComparison.Ordinal);
			}
			catch
			{
				// By this point a and b are different references, so a serialization failure makes
				// the values count as unequal.
				return ReferenceEquals(a, b);
			}
		}
	}
}
