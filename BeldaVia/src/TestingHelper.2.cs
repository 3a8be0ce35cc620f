/*
 * Reads two optional test overrides, a culture name and a minimum log severity, from one fixed key
 * in the 64-bit view of HKLM, and falls back to defaults whenever the key, the value or its
 * parsing fails. The typed GetRegistryValue overloads all route through the object overload, which
 * swallows every exception, and the public getters then check that the value is usable.
 */
using Microsoft.Win32;
using ObdaDor;
using System;
using System.Diagnostics;
using System.Globalization;

namespace BeldaVia
{
    internal static class TestingHelper
    {
        const string TestingRegistryKeyPath = @"SOFTWARE\RallaTix\ScriptRunner\Testing";

        const string MinimumLogSeverityValueName = "MinimumLoggingSeverity";

        const string OverridingCultureValueName = "OverridingCulture";

        internal static CultureInfo GetOverridingCulture()
        {
            var overridingCulture = GetRegistryValue(OverridingCultureValueName, string.Empty);

            Logger.Write($"Overriding culture from registry: '{overridingCulture}'", Logger.Severity.Debug);

            try
            {
                if (!string.IsNullOrEmpty(overridingCulture))
                {
                    // An unknown culture name throws here and is caught below, so the caller gets
                    // the current culture instead.
                    return new CultureInfo(overridingCulture);
                }
            }
            catch(Exception ex)
            {
                Logger.WriteException($"while getting the overriding culture. [{overridingCulture}]", ex, Logger.Severity.Errors);
            }

            return CultureInfo.CurrentCulture;
        }

        internal static Logger.Severity GetMinimumLogSeverity()
        {
            var minimumLogSeverity = GetRegistryValue(MinimumLogSeverityValueName, 1);

            // A stored number outside the enum (for example 99) gives Information rather than an
            // undefined Severity value.
            if (Enum.IsDefined(typeof(Logger.Severity), minimumLogSeverity))
            {
                return (Logger.Severity)minimumLogSeverity;
            }

            return Logger.Severity.Information;
        }

        static int GetRegistryValue(string valueName, int defaultValue)
        {
            try
            {
                // The value is parsed from its string form, so both a DWORD and a numeric string
                // work; any other text makes int.Parse throw, and the default is returned.
                return int.Parse(GetRegistryValue(valueName, (object)defaultValue).ToString());
            }
            catch
            {
                return defaultValue;
            }
        }

        static string GetRegistryValue(string valueName, string defaultValue)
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

        static object GetRegistryValue(string valueName, object defaultValue)
        {
            try
            {
                using(var hklm = RegistryKey.OpenBaseKey(RegistryHive.LocalMachine, RegistryView.Registry64))
                {
                    // A missing subkey gives null and falls to the default through ??; GetValue
                    // itself returns the default when the value name is absent.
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
