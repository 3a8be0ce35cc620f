using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    [ExcludeFromCodeCoverage]   // Reason: Currently a dumb structure, just used to return data. No business rules are number now.
    public class GraphReportContent<T> where T : class
    {
        /// <summary>
        /// Both lists start empty, never null, so callers can iterate them without a null check.
        /// </summary>
        public List<string> columns { get; set; } = new List<string>();
        public List<T> values { get; set; } = new List<T>();
    }
}
