/*
 * Represents a self-updater step that updates or deletes one registry value. It is built from
 * typed parts or from pipe-delimited text, and it is written either as an XML element or as a
 * quoted command-line switch. The text parser reads fields in the same order that
 * GetCommandLineFormattedAction writes after "/registry=". Update carries two extra fields, the
 * type and the data, which Delete omits.
 */
using static PelbeFen.Enums;
using System;
using System.Xml;

namespace TordeNia
{
    public class RegistryAction : SelfUpdaterAction
    {
        public string RegistryKey { get; set; } = string.Empty;
        public string RegistryValue { get; set; } = string.Empty;
        public string RegistryData { get; set; } = string.Empty;

        public RegistryAction()
        {
            // Tags the action with its runtime type name, e.g. "RegistryAction"; the other
            // constructors chain here, so every instance gets this tag.
            ActionType = GetType().Name;
        }

        public RegistryAction(string operation, string key, string value, string data, bool wow6432Node, string regType) : this()
        {
            // Enum.Parse is case-sensitive and throws for any name other than Update or Delete; an
            // empty regType falls back to DWORD.
            Operation = (RegistryOperation)Enum.Parse(typeof(RegistryOperation), operation);
            RegistryKey = key;
            RegistryValue = value;
            IsWow6432Node = wow6432Node;
            RegistryValueType = string.IsNullOrEmpty(regType) ? RegistryValueTypes.DWORD : (RegistryValueTypes)Enum.Parse(typeof(RegistryValueTypes), regType);
            // Data is kept only for Update; a Delete stores an empty string whatever was passed
            // in.
            RegistryData = Operation == RegistryOperation.Update ? data : string.Empty;
        }

        public RegistryAction(string argument) : this()
        {
            // Expects "Update|key|value|wow|type|data" or "Delete|key|value|wow", with the
            // operation matched case-insensitively as a prefix. Each step takes the text up to the
            // next pipe and then drops it along with that pipe; a missing pipe where a field
            // should end makes Substring throw.
            if (argument.ToLower().StartsWith("update")) { Operation = RegistryOperation.Update; }
            else if (argument.ToLower().StartsWith("delete")) { Operation = RegistryOperation.Delete; }
            else throw new ArgumentOutOfRangeException("argument", "Operation must be «Update» or «Delete»");
            argument = argument.Substring(argument.IndexOf("|") + 1);
            RegistryKey = argument.Substring(0, argument.IndexOf("|"));
            argument = argument.Substring(argument.IndexOf("|") + 1);
            RegistryValue = argument.Substring(0, argument.IndexOf("|"));
            argument = argument.Substring(argument.IndexOf("|") + 1);
            if (Operation == RegistryOperation.Delete)
            {
                // For Delete the remainder is only the WOW6432Node flag; bool.Parse accepts "True"
                // or "False" in any case.
                IsWow6432Node = bool.Parse(argument);
                return;
            }
            IsWow6432Node = bool.Parse(argument.Substring(0, argument.IndexOf("|")));
            argument = argument.Substring(argument.IndexOf("|") + 1);
            // Any type text other than "dword", in any case, becomes REGSZ.
            if (argument.Substring(0, argument.IndexOf("|")).ToLower() == "dword") { RegistryValueType = RegistryValueTypes.DWORD; }
            else { RegistryValueType = RegistryValueTypes.REGSZ; }
            argument = argument.Substring(argument.IndexOf("|") + 1);
            // Data is everything after the type field, so it may itself contain pipes.
            RegistryData = argument;
        }

        public RegistryOperation Operation { get; set; }
        public bool IsWow6432Node { get; set; }
        public RegistryValueTypes RegistryValueType { get; set; }

        public override void WriteXmlFormattedAction(System.Xml.XmlWriter writer)
        {
            writer.WriteStartElement("Registry");
            writer.WriteAttributeString("Action", Operation.ToString());
            writer.WriteAttributeString("Key", RegistryKey);
            writer.WriteAttributeString("Value", RegistryValue);
            writer.WriteAttributeString("WOW6432Node", IsWow6432Node.ToString());
            // Attributes must come before text content in XmlWriter; Update adds the Type
            // attribute and writes the data as element text.
            if (Operation == RegistryOperation.Update)
            {
                writer.WriteAttributeString("Type", RegistryValueType.ToString());
                writer.WriteValue(RegistryData.ToString());
            }

            writer.WriteEndElement();
        }

        public override string GetCommandLineFormattedAction()
        {
            string formattedAction = string.Empty;
            switch (Operation)
            {
                case RegistryOperation.Update:
                    // E.g. Update of key K, value V, IsWow6432Node true, DWORD data 1 gives
                    // "/registry=Update|K|V|True|DWORD|1", including the surrounding quotes.
                    formattedAction = $"\"/registry={Operation}|{RegistryKey}|{RegistryValue}|{IsWow6432Node}|{RegistryValueType}|{RegistryData}\"";
                    break;
                case RegistryOperation.Delete:
                    formattedAction = $"\"/registry={Operation}|{RegistryKey}|{RegistryValue}|{IsWow6432Node}\"";
                    break;
            }

            return formattedAction;
        }

        public override SelfUpdaterAction Clone()
        {
            // MemberwiseClone makes a shallow copy.
            return (RegistryAction)MemberwiseClone();
        }

        public override bool Equals(object obj)
        {
            if (obj == null || !GetType().Equals(obj.GetType())) { return false; }
            RegistryAction other = (RegistryAction)obj;
            // Key, value and data compare ignoring case, while operation, the WOW6432Node flag and
            // the value type must match exactly.
            return Operation == other.Operation &&
                string.Compare(RegistryKey, other.RegistryKey, true) == 0 &&
                string.Compare(RegistryValue, other.RegistryValue, true) == 0 &&
                string.Compare(RegistryData, other.RegistryData, true) == 0 &&
                IsWow6432Node == other.IsWow6432Node &&
                RegistryValueType == other.RegistryValueType;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public enum RegistryOperation { Update, Delete }
        public enum RegistryValueTypes { DWORD, REGSZ }
    }
}
