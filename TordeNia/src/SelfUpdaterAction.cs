/*
 * Abstract base for self-updater actions: it carries the actionType string that the JSON converter
 * uses to pick a concrete class, and each subclass must render itself as XML and as a command-line
 * string.
 */
using Newtonsoft.Json;

namespace TordeNia
{

    public abstract class SelfUpdaterAction: evlaDex.Shared.Models.Model<SelfUpdaterAction>
    {
        [JsonProperty(PropertyName = "actionType")]
        public string ActionType { get; set; }
        /// <summary>
        /// Two actions are equal whenever their runtime types match; ActionType and subclass fields
        /// are not compared.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || GetType() != obj.GetType())
                return false;

            return true;
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

        public abstract void WriteXmlFormattedAction(System.Xml.XmlWriter writer);

        public abstract string GetCommandLineFormattedAction();

    }
}
