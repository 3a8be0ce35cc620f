/*
 * Formats an exception's runtime type full name as a bracketed tag.
 */
using System;

namespace TorriLor
{
    public static class ExceptionExtensions
    {
        /// <summary>
        /// Returns "[Full.Type.Name]"
        /// </summary>
        /// <param name="ex"></param>
        /// <returns></returns>
        public static string GetTypeFullNameTag(this Exception ex)
        {
            var name = string.Empty;
            try
            {
                // A null ex leaves name null, which the interpolation renders as nothing, giving
                // "[]".
                name = ex?.GetType().FullName;
            } catch { }
            
            return $"[{name}]";
        }
    }
}
