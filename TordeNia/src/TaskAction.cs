/*
 * Describes deleting or disabling a named task as a self-updater action, built from an operation
 * and a name or from one "operation|name" argument. It renders itself as an XML Task element or as
 * a /task= switch, and equality compares the operation and the name ignoring case.
 */
using System;
using System.Xml;

namespace TordeNia
{
    public class TaskAction : SelfUpdaterAction
    {
        public enum TaskOperation
        {
            Delete,
            Disable
        }

        public TaskAction()
        {
            ActionType = GetType().Name;
        }

        public TaskAction(string operation, string taskName) : this()
        {
            // Enum.Parse here is case-sensitive, so "Delete" and "Disable" succeed but "delete"
            // throws ArgumentException.
            Operation = (TaskOperation)Enum.Parse(typeof(TaskOperation), operation);

            TaskName = taskName;
        }

        public TaskAction(string argument) : this()
        {
            // Unlike the two-argument constructor, this prefix match ignores case.
            if (argument.ToLower().StartsWith("delete"))
            {
                Operation = TaskOperation.Delete;
            }
            else if (argument.ToLower().StartsWith("disable"))
            {
                Operation = TaskOperation.Disable;
            }
            else
            {
                throw new ArgumentOutOfRangeException(nameof(argument), "Operation must be «Delete» or «Disable»");
            }

            if (argument.Contains("|"))
            {
                // The name is everything after the first '|', including any further '|'
                // characters.
                TaskName = argument.Substring(argument.IndexOf("|") + 1);
                return;
            }

            throw new ArgumentOutOfRangeException(nameof(argument), "Operation and task name must separated by a '|' character");
        }

        /// <summary>
        /// Disable is the value a parameterless construction keeps.
        /// </summary>
        public TaskOperation Operation { get; set; } = TaskOperation.Disable;

        public string TaskName { get; set; } = string.Empty;


        public override void WriteXmlFormattedAction(XmlWriter writer)
        {
            writer.WriteStartElement("Task");

            // The enum name, "Delete" or "Disable", is written as is, matching what the
            // two-argument constructor parses.
            writer.WriteAttributeString("Action", Operation.ToString());

            writer.WriteValue(TaskName);
            writer.WriteEndElement();
        }


        public override string GetCommandLineFormattedAction()
        {
            // A name with a space wraps the whole switch in quotes: Delete with "My Task" gives
            // "/task=Delete|My Task" inside quotes.
            return $"{(TaskName.Contains(" ") ? "\"" : string.Empty)}/task={Operation}|{TaskName}{(TaskName.Contains(" ") ? "\"" : string.Empty)}";
        }

        public override SelfUpdaterAction Clone()
        {
            return (TaskAction)MemberwiseClone();
        }

        public override bool Equals(object obj)
        {
            if (obj == null || GetType().Equals(obj.GetType()) == false)
            {
                return false;
            }

            var a = (TaskAction)obj;

            return Operation == a.Operation && string.Compare(TaskName, a.TaskName, true) == 0;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }
    }
}
