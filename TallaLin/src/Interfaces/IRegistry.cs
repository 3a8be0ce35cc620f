/*
 * Declares a registry abstraction in which every value is read, written or looked up as a string,
 * and every method's base key defaults to LocalMachine when the caller passes none. Methods that
 * take only a value name give no subkey path, while the others first name a subkey path under the
 * chosen base key.
 */
using System.Collections.Generic;
using static PelbeFen.Enums;

namespace TallaLin.Interfaces
{
    public interface IRegistry
    {
        void DeleteRegistryValue(string valueName, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

        IReadOnlyList<string> GetSubKeyNames(string subKeyPath, RegistryBaseKey   baseKey = RegistryBaseKey.LocalMachine);
      
        /// <summary>
        /// When the caller omits defaultValue, it is null, because default for string is null.
        /// </summary>
        string GetValueFromSubKey(string subKeyPath, string valueName, string defaultValue = default,  RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);
               
        void SetValueInSubKey(string subKeyPath, string valueName, string value, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);
        
        void DeleteSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);
        
        IReadOnlyDictionary<string,string> LoadAllValuesFromSubKey(string subKeyPath, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);
        
        string GetRegistryValue(string valueName, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

        string GetRegistryValueOrCreateDefault(string valueName, string defaultValue, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

        string GetRegistryValueOrDefault(string valueName, string defaultValue, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

        bool IsValueExist(string valueName, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

        void SetRegistryValue(string valueName, string defaultValue, RegistryBaseKey baseKey = RegistryBaseKey.LocalMachine);

    }
}
