/*
 * Describes stopping or disabling a named service as a self-updater action, built either from an
 * operation and a name or from one "operation|name" argument. It renders itself as an XML Service
 * element or as a /service= command-line switch, and two actions are equal when their operations
 * match and their names match ignoring case.
 */
using System;
using System.Xml;

namespace TordeNia
{
    public class ServiceAction : SelfUpdaterAction
    {
        public enum ServiceOperation
        {
            Shutdown,
            Disable
        }

        public ServiceAction()
        {
            // ActionType is set to the runtime class name, so every constructor that chains here
            // records it.
            ActionType = GetType().Name;
        }

        public ServiceAction(string operation, string serviceName) : this()
        {
            // Only "stop" in any letter case maps to Shutdown; every other operation string,
            // including misspellings, becomes Disable.
            Operation = operation.ToLower() == "stop" ? ServiceOperation.Shutdown : ServiceOperation.Disable;
            ServiceName = serviceName;
        }

        public ServiceAction(string argument) : this()
        {
            // The prefix check ignores case, so "STOP|Svc" and "stopped|Svc" both give Shutdown.
            if (argument.ToLower().StartsWith("stop"))
            {
                Operation = ServiceOperation.Shutdown;
            }
            else if (argument.ToLower().StartsWith("disable"))
            {
                Operation = ServiceOperation.Disable;
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(argument), "Operation must be «Stop» or «Disable»");
            }

            if (argument.Contains("|"))
            {
                // Everything after the first '|' becomes the name, so "Disable|A|B" gives the name
                // "A|B".
                ServiceName = argument.Substring(argument.IndexOf("|") + 1);
                return;
            }

            throw new ArgumentOutOfRangeException(nameof(argument), "Operation and service name must separated by a '|' character");
        }

        public ServiceOperation Operation { get; set; }

        public string ServiceName { get; set; } = string.Empty;


        public override void WriteXmlFormattedAction(XmlWriter writer)
        {
            writer.WriteStartElement("Service");
            // Shutdown is written as "Stop", the same word the string constructors read back as
            // Shutdown.
            writer.WriteAttributeString("Action", Operation == ServiceOperation.Shutdown ? "Stop" : "Disable");
            writer.WriteValue(ServiceName);
            writer.WriteEndElement();
        }


        public override string GetCommandLineFormattedAction()
        {
            // A name containing a space quotes the whole switch: Shutdown with "My Svc" gives
            // "/service=Stop|My Svc" inside quotes.
            return $"{(ServiceName.Contains(" ") ? "\"" : string.Empty)}/service={(Operation == ServiceOperation.Shutdown ? "Stop" : "Disable")}|{ServiceName}{(ServiceName.Contains(" ") ? "\"" : string.Empty)}";
        }

        public override SelfUpdaterAction Clone()
        {
            return (ServiceAction)MemberwiseClone();
        }

        public override bool Equals(object obj)
        {
            if (obj == null || GetType().Equals(obj.GetType()) == false)
            {
                return false;
            }

            var a = (ServiceAction)obj;

            // A different subclass is never equal; for this type "Svc" and "SVC" with the same
            // operation are equal.
            return Operation == a.Operation && string.Compare(ServiceName, a.ServiceName, true) == 0;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
