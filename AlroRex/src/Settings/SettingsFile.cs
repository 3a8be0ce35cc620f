/*
 * Pairs a settings file path with its last-modified time so that files can be ordered by recency.
 */
using System;

namespace AlroRex.Settings
{
    internal class SettingsFile : IComparable<SettingsFile>
    {
        internal SettingsFile(string fullPath, DateTime lastModified)
        {
            Path = fullPath;
            LastModified = lastModified;
        }

        internal string Path { get; set; } = string.Empty;

        internal DateTime LastModified { get; set; } = DateTime.MinValue;

        /// <summary>
        /// The arguments are reversed, so sorting puts the most recently modified file first;
        /// comparing with null throws.
        /// </summary>
        public int CompareTo(SettingsFile other) =>
            other == null
                ? throw new ArgumentNullException(nameof(other))
                : DateTime.Compare(other.LastModified, LastModified);

        public override string ToString() => LastModified.ToShortDateString();
    }
}
