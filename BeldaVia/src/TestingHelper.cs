/*
 * Reads optional testing overrides, a culture and a minimum log severity, from a fixed key in the
 * 64-bit local machine registry view. The three GetRegistryValue overloads layer fallbacks: the
 * object version returns the default when the key or value is absent or reading fails, and the int
 * and string versions convert that result, returning their own default if conversion throws.
 */
using Microsoft.Win32;
using System;
using System.Globalization;

namespace BeldaVia
{
    internal static class TestingHelper
    {
        private const string TestingRegistryKeyPath = @"SOFTWARE\RallaTix\ScriptRunner\Testing";
        private const string MinimumLogSeverityValueName = "MinimumLoggingSeverity";
        private const string OverridingCultureValueName = "OverridingCulture";

        internal static CultureInfo GetOverridingCulture()
        {
            var overridingCulture = GetRegistryValue(OverridingCultureValueName, string.Empty);

            Logger.Write($"Overriding culture from registry: '{overridingCulture}'", Logger.Severity.Debug);

            try
            {
                // An empty value means no override and returns null; a name that CultureInfo
                // rejects is logged and also ends in null.
                if (!string.IsNullOrEmpty(overridingCulture))
                {
                    return new CultureInfo(overridingCulture);
                }
            }
            catch (Exception ex)
            {
                Logger.WriteException($"while getting the overriding culture. [{overridingCulture}]", ex, Logger.Severity.Errors);
            }

            return null;
        }

        internal static Logger.Severity GetMinimumLogSeverity()
        {
            var overridingSe = GetRegistryValue(MinimumLogSeverityValueName, (int)Logger.Severity.Information);

            // A stored number that is not a Severity member, such as 99, falls back to
            // Information, as does a missing value.
            if (Enum.IsDefined(typeof(Logger.Severity), overridingSe))
            {
                return (Logger.Severity)overridingSe;
            }

            return Logger.Severity.Information;
        }

        private static int GetRegistryValue(string valueName, int defaultValue)
        {
            try
            {
                // ToString followed by int.Parse accepts either a DWORD or a numeric string value;
                // text such as "abc" returns the default.
                return int.Parse(GetRegistryValue(valueName, (object)defaultValue).ToString());
            }
            catch
            {
                return defaultValue;
            }
        }

        private static string GetRegistryValue(string valueName, string defaultValue)
        {
            try
            {
                return GetRegistryValue(valueName, (object)defaultValue).ToString();
            }
            catch
            {
                return defaultValue;
            }
        }

        private static object GetRegistryValue(string valueName, object defaultValue)
        {
            try
            {
                // The explicit 64-bit view makes a 32-bit process read the same key as a 64-bit
                // one instead of the redirected path.
                using (var hklm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64))
                {
                    return hklm.OpenSubKey(TestingRegistryKeyPath, false)?.GetValue(valueName, defaultValue) ?? defaultValue;
                }
            }
            catch
            {
                return defaultValue;
            }
        }
    }
}
