/*
 * Holds a process-wide, thread-safe table of log categories assigned to types, which
 * LogCategoryMap consults before any other lookup. Lookups ignore case and surrounding white
 * space, and blank names never match.
 */
using System;
using System.Collections.Concurrent;

namespace AlroRex.Factories
{
    /// <summary>
    /// Runtime view of the <see cref="LogCategory"/> assignments made for
    /// logger-consuming types.
    /// </summary>
    public static class LogCategoryRegistry
    {
        private static readonly ConcurrentDictionary<string, LogCategory> Assignments =
            new ConcurrentDictionary<string, LogCategory>(StringComparer.OrdinalIgnoreCase);

        /// <summary>
        /// Types in different namespaces with the same simple name share one entry, and the later
        /// Assign overwrites the earlier. A null type is ignored.
        /// </summary>
        public static void Assign(Type? type, LogCategory category)
        {
            if (type is null)
                return;

            // Keyed by simple name.
            Assignments[type.Name] = category;
        }

        public static void Assign<T>(LogCategory category) => Assign(typeof(T), category);

        public static bool TryResolve(string? name, out LogCategory category)
        {
            if (string.IsNullOrWhiteSpace(name))
            {
                category = LogCategory.Core;
                return false;
            }

            return Assignments.TryGetValue(name.Trim(), out category);
        }

        public static void Clear() => Assignments.Clear();
    }
}
