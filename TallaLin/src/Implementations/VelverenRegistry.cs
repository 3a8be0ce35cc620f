/*
 * Adds a fixed default hive to a wrapped Registry and forwards every call to it. Each short
 * overload fills in the stored base key and calls its two-argument virtual counterpart, which
 * hands the call to the wrapped provider unchanged. The subkey helpers have their own default hive
 * instead. Subclasses only pick constructor arguments, as the service and user registries do with
 * the same key path in different hives.
 */
using System.Collections.Generic;
using TallaLin.Interfaces;
using static PelbeFen.Enums;

namespace TallaLin.Implementations
{
    /// <summary>
    /// Wraps a Registry with a fixed base key; overloads without a base key use that default, the
    /// others override it per call.
    /// </summary>
    public abstract class VelverenRegistry : IRegistry
    {
        /// <summary>
        /// In the subclasses shown, this Registry carries the key path, so this class only decides
        /// which hive each call targets.
        /// </summary>
        private readonly Registry _registryProvider;
        /// <summary>
        /// The hive used by the overloads that take no base key; being readonly, it stays fixed for
        /// the instance's lifetime.
        /// </summary>
        private readonly RegistryBaseKey _registryBaseKey;

        /// <summary>
        /// Both arguments are stored as given, and nothing is read from the registry until a method
        /// is called.
        /// </summary>
        public VelverenRegistry(Registry registryProvider, RegistryBaseKey registryBaseKey)
        {
            _registryProvider = registryProvider;
            _registryBaseKey = registryBaseKey;
        }

        public virtual void DeleteRegistryValue(string valueName)
        {
            // The call goes through the virtual overload, so a subclass that overrides the
            // two-argument form changes this path as well.
            DeleteRegistryValue(valueName, _registryBaseKey);
        }

        public virtual string GetRegistryValueOrCreateDefault(string valueName, string defaultValue)
        {
            return GetRegistryValueOrCreateDefault(valueName, defaultValue, _registryBaseKey);
        }

        public virtual string GetRegistryValueOrDefault(string valueName, string defaultValue)
        {
            return GetRegistryValueOrDefault(valueName, defaultValue, _registryBaseKey);
        }

        public virtual string GetRegistryValue(string valueName)
        {
            return GetRegistryValue(valueName, _registryBaseKey);
        }

        public virtual bool IsValueExist(string valueName)
        {
            return IsValueExist(valueName, _registryBaseKey);
        }

        /// <summary>
        /// The second argument is the value written, despite its name.
        /// </summary>
        public virtual void SetRegistryValue(string valueName, string defaultValue)
        {
            // For a VelverenUserRegistry, SetRegistryValue("X", "1") writes under CurrentUser,
            // because that is the stored base key.
            SetRegistryValue(valueName, defaultValue, _registryBaseKey);
        }

        public virtual void DeleteRegistryValue(string valueName, RegistryBaseKey baseKey)
        {
            _registryProvider.DeleteRegistryValue(valueName, baseKey);
        }

        public virtual string GetRegistryValueOrCreateDefault(string valueName, string defaultValue, RegistryBaseKey baseKey)
        {
            return _registryProvider.GetRegistryValueOrCreateDefault(valueName, defaultValue, baseKey);
        }

        public virtual string GetRegistryValueOrDefault(string valueName, string defaultValue, RegistryBaseKey baseKey)
        {
            return _registryProvider.GetRegistryValueOrDefault(valueName, defaultValue, baseKey);
        }

        public virtual string GetRegistryValue(string valueName, RegistryBaseKey baseKey)
        {
            return _registryProvider.GetRegistryValue(valueName, baseKey);
        }

        public virtual bool IsValueExist(string valueName, RegistryBaseKey baseKey)
        {
            return _registryProvider.IsValueExist(valueName, baseKey);
        }

        public virtual void SetRegistryValue(string valueName, string defaultValue, RegistryBaseKey baseKey)
        {
            _registryProvider.SetRegistryValue(valueName, defaultValue, baseKey);
        }

        /// <summary>
        /// Unlike the other members, this has no short overload or default, so callers must always
        /// name the hive.
        /// </summary>
        public virtual IReadOnlyList<string> GetSubKeyNames(string subKeyPath, RegistryBaseKey baseKey)
        {
            return _registryProvider.GetSubKeyNames(subKeyPath, baseKey);
        }

        /// <summary>
        /// Subkey helpers default to the machine hive, not the instance's base key.
        /// </summary>
        public virtual string GetValueFromSubKey(string subKeyPath, string valueName, string defaultValue = null, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            // A VelverenUserRegistry that calls this without a base key reads LocalMachine, not
            // CurrentUser.
            return _registryProvider.GetValueFromSubKey(subKeyPath, valueName, defaultValue, baseKey);
        }

        public virtual void SetValueInSubKey(string subKeyPath, string valueName, string value, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            // Writes follow the same default, so omitting the base key on a user-hive instance
            // still targets the machine hive.
            _registryProvider.SetValueInSubKey(subKeyPath, valueName, value, baseKey);
        }

        public virtual void DeleteSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            _registryProvider.DeleteSubKey(subKeyPath, baseKey);
        }

        public virtual IReadOnlyDictionary<string, string> LoadAllValuesFromSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine)
        {
            return _registryProvider.LoadAllValuesFromSubKey(subKeyPath, baseKey);
        }
    }
}
