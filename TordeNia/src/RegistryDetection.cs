/*
 * Describes a registry check used for detection: a key, a value, the expected data and a
 * comparison operator, along with a view flag and a value type. It can render a PowerShell
 * registry-provider path for the key and write itself as an XML element. Each operator's
 * Description holds the matching PowerShell comparison operator.
 */
using evlaDex.Shared.Models;
using System;
using System.ComponentModel;
using System.Xml;

namespace TordeNia
{
    public class RegistryDetection : Model<RegistryDetection>
    {
        public string RegistryData { get; set; } = string.Empty;
        public string RegistryKey { get; set; } = string.Empty;
        public string RegistryValue { get; set; } = string.Empty;
        public ComparisonOperator TestComparisonOperator { get; set; } = ComparisonOperator.Equals;

        public RegistryDetection()
        {
        }

        public RegistryDetection(string key, string value, string data, bool wow6432Node, string regType, string testComparisonOperator)
        {
            RegistryKey = key;
            RegistryValue = value;
            IsWow6432Node = wow6432Node;
            // Empty regType and operator texts default to DWORD and Equals; any other text goes
            // through case-sensitive Enum.Parse and throws if it names no member.
            RegistryValueType = string.IsNullOrEmpty(regType) ? RegistryValueTypes.DWORD : (RegistryValueTypes)Enum.Parse(typeof(RegistryValueTypes), regType);
            RegistryData = data;
            TestComparisonOperator = string.IsNullOrEmpty(testComparisonOperator) ? ComparisonOperator.Equals : (ComparisonOperator)Enum.Parse(typeof(ComparisonOperator), testComparisonOperator);
        }

        public bool IsWow6432Node { get; set; }
        public RegistryValueTypes RegistryValueType { get; set; }

        /// <summary>
        /// Builds an HKEY_LOCAL_MACHINE path for the PowerShell registry provider. With the
        /// WOW6432Node flag set and a key under SOFTWARE, the first 8 characters are replaced by an
        /// embedded PowerShell expression that picks SOFTWARE in a 32-bit process ([IntPtr]::Size
        /// of 4) and SOFTWARE\wow6432node otherwise. For example, SOFTWARE\A\B keeps \A\B after
        /// that expression. Other keys are appended unchanged.
        /// </summary>
        public string GetFullRegistryKeyPath()
        {
            string registryKeyPath = string.Empty;
            if (IsWow6432Node)
            {
                if (RegistryKey.StartsWith("SOFTWARE\\", StringComparison.OrdinalIgnoreCase)) { registryKeyPath = @"registry::HKEY_LOCAL_MACHINE\" + "$(if([IntPtr]::Size-eq4){'SOFTWARE'}else{'SOFTWARE\\wow6432node'})" + RegistryKey.Substring(8); }
                else { registryKeyPath = @"registry::HKEY_LOCAL_MACHINE\" + RegistryKey; }
            }
            else { registryKeyPath = @"registry::HKEY_LOCAL_MACHINE\" + RegistryKey; }

            return registryKeyPath;
        }

        public void WriteXmlFormattedAction(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("Registry");
            writer.WriteAttributeString("Key", RegistryKey);
            writer.WriteAttributeString("Value", RegistryValue);
            writer.WriteAttributeString("WOW6432Node", IsWow6432Node.ToString());
            writer.WriteAttributeString("Operator", TestComparisonOperator.ToString());
            writer.WriteAttributeString("Type", RegistryValueType.ToString());
            // Type and data are written for every detection, with the text content placed after
            // all attributes as XmlWriter requires.
            writer.WriteValue(RegistryData.ToString());
            writer.WriteEndElement();
        }

        public enum ComparisonOperator
        {
            [Description("-ne")]
            NotEquals,
            [Description("-eq")]
            Equals,
            [Description("-like")]
            Like,
            [Description("-match")]
            Match,
            [Description("-notmatch")]
            NotMatch,
            [Description("-gt")]
            GreaterThan,
            [Description("-lt")]
            LessThan,
            [Description("-le")]
            LessThanOrEqualTo,
            [Description("-ge")]
            GreaterThanOrEqualTo
        }
        public enum RegistryValueTypes { DWORD, REGSZ }
    }
}
