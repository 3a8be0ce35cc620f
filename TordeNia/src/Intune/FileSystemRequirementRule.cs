/*
 * Describes one file-system requirement for a Win32 line-of-business app as it is sent to
 * Microsoft Graph. The constructor fixes the Graph type name, the properties carry the rule's
 * values, and Equals compares two rules field by field, including the type name.
 */
using Newtonsoft.Json;
using static PelbeFen.Enums;

namespace TordeNia.Intune
{
    public class FileSystemRequirementRule : RequirementRule
    {
        public FileSystemRequirementRule()
        {
            // Set here rather than by callers, so every new rule serialises with this type; Equals
            // also compares it.
            this.odatatype = "#microsoft.graph.win32LobAppFileSystemRequirement";
        }
        
        /// <summary>
        /// Written even when false or at the enum default, so the request always carries these
        /// values.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool check32BitOn64System { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppFileSystemDetectionType detectionType { get; set; }

        public string fileOrFolderName { get; set; }

        public string path { get; set; }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            // The `is` test also accepts subclasses of this rule.
            if (!(obj is FileSystemRequirementRule)) return false;

            var target = (FileSystemRequirementRule)obj;
            
            // detectionValue and @operator come from RequirementRule, because this class does not
            // declare them; two null strings count as equal.
            return (this.check32BitOn64System == target.check32BitOn64System) 
                && (this.detectionValue == target.detectionValue)
                && (this.odatatype == target.odatatype)
                && (this.path == target.path)
                && (this.fileOrFolderName == target.fileOrFolderName)
                && (this.detectionType == target.detectionType) 
                && (this.@operator == target.@operator);
        }

        /// <summary>
        /// The reference-based hash does not follow the value-based Equals above.
        /// </summary>
        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

    }
}
