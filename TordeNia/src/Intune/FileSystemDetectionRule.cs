/*
 * A typed file-system detection rule. The constructor stamps the mixed-case @odata.type value that
 * IntuneDetectionJsonConverter matches after lowercasing, and Equals gives value equality over all
 * seven fields.
 */
using Newtonsoft.Json;
using static PelbeFen.Enums;

namespace TordeNia.Intune
{
    public class FileSystemDetectionRule : DetectionRule
    {
        public FileSystemDetectionRule()
        {
            this.odatatype = "#microsoft.graph.win32LobAppFileSystemDetection";
        }

        /// <summary>
        /// Include writes these three members into the JSON even at their default values (false, or
        /// the enum's zero value) when the serializer is set to skip defaults.
        /// </summary>
        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppDetectionOperator @operator { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public bool check32BitOn64System { get; set; }

        [JsonProperty(DefaultValueHandling = DefaultValueHandling.Include)]
        public Win32LobAppFileSystemDetectionType detectionType { get; set; }

        public string detectionValue { get; set; }

        public string fileOrFolderName { get; set; }

        public string path { get; set; }

        public override bool Equals(object obj)
        {
            if (obj == null) return false;
            if (!(obj is FileSystemDetectionRule)) return false;

            var target = (FileSystemDetectionRule)obj;

            // The string fields use ==, so the comparison is ordinal and case-sensitive, and two
            // nulls match.
            return (this.check32BitOn64System == target.check32BitOn64System)
                && (this.detectionValue == target.detectionValue)
                && (this.odatatype == target.odatatype)
                && (this.path == target.path)
                && (this.fileOrFolderName == target.fileOrFolderName)
                && (this.detectionType == target.detectionType)
                && (this.@operator == target.@operator);
        }

        public override int GetHashCode()
        {
            return base.GetHashCode();
        }

    }
}
