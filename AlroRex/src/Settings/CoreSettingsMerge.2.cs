using AlroRex.Audit;
using AlroRex.Crypto;
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;

namespace AlroRex.Settings
{
    /// <summary>
    /// Utility methods for applying partial edits to a fresh copy of <see cref="CoreSettings"/>.
    /// </summary>
    public static class CoreSettingsMerge
    {
        /// <summary>
        /// Produces a deep copy of the supplied settings by saving them to a stream and loading them back.
        /// </summary>
        public static CoreSettings Clone(CoreSettings settings)
        {
            // Passing null gives null back rather than an empty settings object.
            if (settings == null)
            {
                return null;
            }

            using (var stream = new MemoryStream())
            {
                settings.SaveToStream(stream);
                stream.Position = 0;
                // The copy is read back with the source's crypto provider, so secrets decrypt to
                // what the source holds.
                return new CoreSettings(stream, settings.CryptoProvider);
            }
        }

        /// <summary>
        /// Copies the named properties from <paramref name="source"/> onto <paramref name="target"/>.
        /// Properties that cannot be read or written are skipped rather than failing the whole merge.
        /// </summary>
        public static IReadOnlyList<string> CopyProperties(CoreSettings source, CoreSettings target, IEnumerable<string> propertyNames)
        {
            // Lists the actual property names copied, in request order; a name requested twice
            // appears twice.
            var copied = new List<string>();
            if (source == null || target == null || propertyNames == null)
            {
                return copied;
            }

            // Case-insensitive lookup lets callers pass "proxypassword" for "ProxyPassword";
            // ToDictionary would throw if two public properties differed only by case.
            var properties = typeof(CoreSettings).GetProperties(BindingFlags.Public | BindingFlags.Instance)
                .ToDictionary(property => property.Name, StringComparer.OrdinalIgnoreCase);

            foreach (var name in propertyNames)
            {
                // Unknown or blank names are skipped silently and simply absent from the returned
                // list.
                if (string.IsNullOrWhiteSpace(name) || !properties.TryGetValue(name, out var property))
                {
                    continue;
                }

                if (!property.CanRead || !property.CanWrite || property.GetIndexParameters().Length > 0)
                {
                    continue;
                }

                try
                {
                    // Reference-typed values are assigned, not copied, so source and target then
                    // share the same collection instance.
                    property.SetValue(target, property.GetValue(source));
                    copied.Add(property.Name);
                }
                catch
                {
                }
            }

            return copied;
        }
    }
}
