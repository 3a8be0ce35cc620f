/*
 * Reads, writes and deletes string values and subkeys under one key path, fixed at construction,
 * in a hive chosen per call. Reads of the base key's own values go through a replaceable reader
 * delegate. When that read is denied with a security or access error and the base key is the
 * publishing service key, the same value is looked up under its Client subkey instead. Other read
 * errors become RegistryProviderException. The subkey readers and GetRegistryValueOrCreateDefault
 * swallow failures and return empty or default results instead.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Security;
using System.Security.AccessControl;
using Microsoft.Win32;
using TallaLin.Exceptions;
using TallaLin.Interfaces;
using static PelbeFen.Enums;

namespace TallaLin.Implementations
{
    public class Registry : IRegistry
    {
        public const string DOTNET_BASE_KEY = @"SOFTWARE\Microsoft\NET Framework Setup\NDP\v4\Full";
        public const string VELVEREN_REGISTRY_KEY = @"SOFTWARE\RallaTix Publishing Service";
        /// <summary>
        /// Fallback location that TryReadClientMirror reads when access to VELVEREN_REGISTRY_KEY
        /// itself is denied; it is the Client child of that key.
        /// </summary>
        public const string VELVEREN_CLIENT_SUBKEY = @"SOFTWARE\RallaTix Publishing Service\Client";

        /// <summary>
        /// Path below the hive root that every operation works on; the subkey methods append their
        /// relative path to it.
        /// </summary>
        private readonly string _baseKey;
        /// <summary>
        /// Takes a key path, a value name and a hive and returns the value as a string;
        /// ReadRegistryValue is used when none is supplied.
        /// </summary>
        private readonly Func<string, string, RegistryBaseKey, string> _registryValueReader;

        public Registry(string baseKey)
            : this(baseKey, null)
        {
        }

        internal Registry(string baseKey, Func<string, string, RegistryBaseKey, string> registryValueReader)
        {
            _baseKey = baseKey;
            // A null reader falls back to ReadRegistryValue, so the field is never null after
            // construction.
            _registryValueReader = registryValueReader ?? ReadRegistryValue;
        }

        public void DeleteRegistryValue(string valueName, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var baseRegistryKey = GetBaseRegistryKey(hive))
                {
                    using (var tempRegistryKey = baseRegistryKey.OpenSubKey(_baseKey, true))
                    {
                        if (tempRegistryKey != null)
                        {
                            // Passing false means a value that does not exist is not an error, and
                            // a missing base key is skipped by the null check above.
                            tempRegistryKey.DeleteValue(valueName, false);
                            tempRegistryKey.Close();
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                throw new RegistryProviderException(ex.Message, ex);
            }
        }

        /// <inheritdoc />
        public string GetRegistryValue(string valueName, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            try
            {
                // The default reader yields an empty string for a missing key or value, and the ??
                // also turns a null from a supplied reader into an empty string.
                return _registryValueReader(_baseKey, valueName, hive) ?? string.Empty;
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException)
            {
                // The mirror is tried only on access errors. If it fails or holds an empty value,
                // the result is an empty string, not an exception.
                return TryReadClientMirror(valueName, hive, out var mirroredValue)
                    ? mirroredValue
                    : string.Empty;
            }
            catch (Exception ex)
            {
                // Any other failure, including an unknown hive from GetBaseRegistryKey, is
                // rethrown with the key path and value name in the message.
                throw CreateReadException(_baseKey, valueName, ex);
            }
        }

        /// <inheritdoc />
        public string GetRegistryValueOrCreateDefault(string valueName, string defaultValue, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            try
            {
                // A null default makes a null result mean the value is missing, empty or
                // whitespace, so a stored "  " is overwritten with defaultValue below.
                var registryValue = GetRegistryValueOrDefault(valueName, null, hive);
                if (registryValue == null)
                {
                    SetRegistryValue(valueName, defaultValue, hive);
                    return defaultValue;
                }

                return registryValue;
            }
            catch
            {
            }

            // Reached only when reading or writing threw; every failure ends here as an empty
            // string, so callers cannot tell it from a stored empty value.
            return string.Empty;
        }

        /// <inheritdoc />
        public string GetRegistryValueOrDefault(string valueName, string defaultValue, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            string registryValue;

            try
            {
                registryValue = _registryValueReader(_baseKey, valueName, hive);
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException)
            {
                registryValue = TryReadClientMirror(valueName, hive, out var mirroredValue)
                    ? mirroredValue
                    : null;
            }
            catch (Exception ex)
            {
                throw CreateReadException(_baseKey, valueName, ex);
            }

            // Whitespace counts as missing: a stored "  " or an unreadable value with no usable
            // mirror yields defaultValue.
            if (!string.IsNullOrWhiteSpace(registryValue))
            {
                return registryValue;
            }

            return defaultValue;
        }

        private bool TryReadClientMirror(string valueName, RegistryBaseKey hive, out string value)
        {
            value = null;
            // The Client fallback exists only for VELVEREN_REGISTRY_KEY (case-insensitive); any
            // other base key reports false right away.
            if (!string.Equals(_baseKey, VELVEREN_REGISTRY_KEY, StringComparison.OrdinalIgnoreCase))
            {
                return false;
            }

            try
            {
                value = _registryValueReader(VELVEREN_CLIENT_SUBKEY, valueName, hive);
                // An empty mirror value counts as not found, and callers ignore value whenever
                // this returns false.
                return !string.IsNullOrEmpty(value);
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException)
            {
                return false;
            }
            catch (Exception ex)
            {
                // Non-access errors on the mirror propagate, wrapped with the mirror path rather
                // than the base key.
                throw CreateReadException(VELVEREN_CLIENT_SUBKEY, valueName, ex);
            }
        }

        /// <inheritdoc />
        public bool IsValueExist(string valueName, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var baseRegistryKey = GetBaseRegistryKey(hive))
                {
                    using (var tempRegistryKey = baseRegistryKey.OpenSubKey(_baseKey, false))
                    {
                        // A missing base key gives null through ?. and so false; only a value that
                        // exists with any data counts.
                        return tempRegistryKey?.GetValue(valueName) != null;
                    }
                }
            }
            catch (Exception ex) when (ex is SecurityException || ex is UnauthorizedAccessException)
            {
                // When access is denied, existence is judged by the mirror, where an empty value
                // counts as absent.
                return TryReadClientMirror(valueName, hive, out _);
            }
            catch (Exception ex)
            {
                throw new RegistryProviderException(ex.Message, ex);
            }
        }

        /// <inheritdoc />
        public void SetRegistryValue(string valueName, string defaultValue, RegistryBaseKey hive = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var baseRegistryKey = GetBaseRegistryKey(hive))
                {
                    // CreateSubKey opens the path for writing and creates any missing keys along
                    // it. The parameter named defaultValue is the value written.
                    using (var tempRegistryKey = baseRegistryKey.CreateSubKey(_baseKey))
                    {
                        tempRegistryKey.SetValue(valueName, defaultValue, RegistryValueKind.String);
                        tempRegistryKey.Close();
                    }
                }
            }
            catch (Exception ex)
            {
                throw new RegistryProviderException(ex.Message, ex);
            }
        }

        /// <inheritdoc />
        public IReadOnlyList<string> GetSubKeyNames(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            try
            {
                // subKeyPath is relative to the base key. "Client" under VELVEREN_REGISTRY_KEY
                // gives VELVEREN_CLIENT_SUBKEY.
                using (var registryBaseKey = GetBaseRegistryKey(baseKey))
                using (var registrySubKey = registryBaseKey.OpenSubKey($@"{_baseKey}\{subKeyPath}", false))
                {
                    if (registrySubKey == null)
                    {
                        return Array.Empty<string>();
                    }

                    // The names are copied into a list, so the result stays valid after the key is
                    // disposed.
                    return registrySubKey.GetSubKeyNames().ToList();
                }
            }
            catch
            {
                // Any failure, including access errors, reads as no subkeys; no mirror fallback is
                // tried here.
                return Array.Empty<string>();
            }
        }

        /// <inheritdoc />
        public string GetValueFromSubKey(string subKeyPath, string valueName, string defaultValue = null, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var registryBaseKey = GetBaseRegistryKey(baseKey))
                using (var registrySubKey = registryBaseKey.OpenSubKey($@"{_baseKey}\{subKeyPath}", false))
                {
                    if (registrySubKey == null)
                    {
                        return defaultValue;
                    }

                    // Convert.ToString maps a missing value to an empty string and renders
                    // non-string data as text, e.g. a DWORD 1 becomes "1". An empty result then
                    // falls back to defaultValue.
                    var value = Convert.ToString(registrySubKey.GetValue(valueName, null));
                    return string.IsNullOrEmpty(value) ? defaultValue : value;
                }
            }
            catch
            {
                return defaultValue;
            }
        }

        /// <inheritdoc />
        public void SetValueInSubKey(string subKeyPath, string valueName, string value, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var registryBaseKey = GetBaseRegistryKey(baseKey))
                using (var registrySubKey = registryBaseKey.CreateSubKey($@"{_baseKey}\{subKeyPath}", true))
                {
                    // A null value is stored as an empty string, which GetValueFromSubKey later
                    // reads back as its defaultValue.
                    registrySubKey.SetValue(valueName, value ?? string.Empty, RegistryValueKind.String);
                }
            }
            catch (Exception ex)
            {
                throw new RegistryProviderException(ex.Message, ex);
            }
        }

        /// <inheritdoc />
        public void DeleteSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var registryBaseKey = GetBaseRegistryKey(baseKey))
                {
                    // Removes the subkey with all of its children; false means a missing subkey is
                    // not an error.
                    registryBaseKey.DeleteSubKeyTree($@"{_baseKey}\{subKeyPath}", false);
                }
            }
            catch (Exception ex)
            {
                throw new RegistryProviderException(ex.Message, ex);
            }
        }

        /// <inheritdoc />
        public IReadOnlyDictionary<string, string> LoadAllValuesFromSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            try
            {
                using (var registryBaseKey = GetBaseRegistryKey(baseKey))
                using (var registrySubKey = registryBaseKey.OpenSubKey($@"{_baseKey}\{subKeyPath}", false))
                {
                    if (registrySubKey == null)
                    {
                        // Unlike the populated result below, this empty dictionary uses the
                        // default case-sensitive comparer.
                        return new Dictionary<string, string>();
                    }

                    // Value names are looked up without regard to case.
                    var result = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
                    foreach (var valueName in registrySubKey.GetValueNames())
                    {
                        result[valueName] = Convert.ToString(registrySubKey.GetValue(valueName, string.Empty));
                    }

                    return result;
                }
            }
            catch
            {
                return new Dictionary<string, string>();
            }
        }

        private RegistryProviderException CreateReadException(string keyPath, string valueName, Exception exception)
        {
            return new RegistryProviderException(
                $"Failed to read registry value '{valueName}' from '{keyPath}': {exception.Message}",
                exception);
        }

        private string ReadRegistryValue(string keyPath, string valueName, RegistryBaseKey hive)
        {
            using (var registryBaseKey = GetBaseRegistryKey(hive))
            using (var registrySubKey = registryBaseKey.OpenSubKey(keyPath, false))
            {
                // Convert.ToString turns a missing key or value into an empty string, not null.
                return Convert.ToString(registrySubKey?.GetValue(valueName, null));
            }
        }

        private RegistryKey GetBaseRegistryKey(RegistryBaseKey hive)
        {
            switch (hive)
            {
                case RegistryBaseKey.ClassesRoot:
                    return Microsoft.Win32.Registry.ClassesRoot;
                case RegistryBaseKey.CurrentUser:
                    return Microsoft.Win32.Registry.CurrentUser;
                case RegistryBaseKey.LocalMachine:
                    return Microsoft.Win32.Registry.LocalMachine;
                case RegistryBaseKey.Users:
                    return Microsoft.Win32.Registry.Users;
                case RegistryBaseKey.CurrentConfig:
                    return Microsoft.Win32.Registry.CurrentConfig;
                default:
                    // Callers either wrap this in RegistryProviderException or, in the catch-all
                    // readers, turn it into an empty or default result.
                    throw new ArgumentOutOfRangeException(nameof(hive), hive, null);
            }
        }
    }
}
