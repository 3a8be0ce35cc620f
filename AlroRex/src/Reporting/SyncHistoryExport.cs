using System;
using System.Linq;

namespace AlroRex.Reporting
{
    /// <summary>A sync history export, ready to be saved under <see cref="FileName"/>.</summary>
    public class SyncHistoryExport
    {
        public string FileName { get; set; }

        public string ContentType { get; set; }

        public string Content { get; set; }

        public int SyncCount { get; set; }
    }

    /// <summary>The export formats: json and html (any letter case).</summary>
    public static class SyncHistoryExportFormats
    {
        private static readonly string[] Formats = { "json", "html" };

        public static bool IsValid(string format) => Formats.Contains(format, StringComparer.OrdinalIgnoreCase);
    }

    /// <summary>The export modes: all, last, lastN and range (any letter case).</summary>
    public static class SyncHistoryExportModes
    {
        private static readonly string[] Modes = { "all", "last", "lastN", "range" };

        public static bool IsValid(string mode) => Modes.Contains(mode, StringComparer.OrdinalIgnoreCase);
    }
}
