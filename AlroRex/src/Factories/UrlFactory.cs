/*
 * Builds request URLs for device and app management resources by joining BaseUrl with a path
 * chosen from the Perimeter value. Each GetUrl overload handles its own subset of Perimeter
 * values: one target for most collections, two or three targets for the file-management path, or a
 * property list for $select queries. Values outside an overload's cases leave the path empty.
 * Escape percent-encodes reserved characters, but GetUrl inserts targets exactly as given.
 */
using System.Collections.Generic;

namespace AlroRex.Factories
{
    public class UrlFactory
    {
        public UrlFactory(string baseUrl)
        {
            BaseUrl = baseUrl;
        }

        /// <summary>
        /// Set only by the constructor. Every URL starts with it followed by a slash, so a BaseUrl
        /// ending in a slash yields a double slash.
        /// </summary>
        public string BaseUrl { get; private set; }

        private static readonly Dictionary<string, string> RESERVED_CHARACTERS = new Dictionary<string, string>()
        {
            { ":", "%3A" }, { "/", "%2F" }, { "?", "%3F" }, { "#", "%23"}, { "[", "%5B" }, { "]", "%5D" }, { "@", "%40" },
            { "!", "%21" }, { "$", "%24" }, { "&", "%26" }, { "'", "%27" }, { "(", "%28" }, { ")", "%29" }, { "*", "%2A" },
            { "+", "%2B" }, { ",", "%2C" }, { ";", "%3B" }, { "=", "%3D" }
        };

        public enum Perimeter
        {
            AppManagement = 0,
            Categories = 1,
            DetectedApps = 2,
            FileManagement = 3,
            Groups = 4,
            Filters = 5,
            ManagedDevices = 6,
            DeviceEnrollmentConfigurations = 7,
            RoleScopeTag = 8,
            DetectedAppManagedDevices = 9,
            RegisteredApplications = 10,
            ExportReports = 11
        }

        /// <summary>
        /// Replaces each reserved character with its percent code, one table entry per pass. No
        /// replacement text contains a key, so the order of passes cannot re-encode earlier output.
        /// "%" and spaces are not in the table and pass through: "a b/c?d" becomes "a b%2Fc%3Fd".
        /// </summary>
        public static string Escape(string value)
        {
            foreach (var rc in RESERVED_CHARACTERS)
                value = value.Replace(rc.Key, rc.Value);
            return value;
        }

        /// <summary>
        /// Cases that build a full URL return at once; the rest set a path and fall through to the
        /// last line, which appends the target after a slash. For Groups and target "abc" the
        /// result is BaseUrl + "/groups/abc". An empty target leaves a trailing slash, and a scope
        /// with no case here, such as FileManagement, keeps the empty path and yields BaseUrl, two
        /// slashes, then the target.
        /// </summary>
        public string GetUrl(UrlFactory.Perimeter scope, string target)
        {
            string url = string.Empty;

            switch (scope)
            {
                case UrlFactory.Perimeter.AppManagement:
                    url = "deviceAppManagement/mobileApps";
                    break;

                case UrlFactory.Perimeter.Categories:
                    // An empty or null target lists all app categories; otherwise it addresses the
                    // categories of the app whose id is target.
                    return $"{BaseUrl}/deviceAppManagement/" + (string.IsNullOrEmpty(target) ? "mobileAppCategories" : $"mobileApps/{target}/categories");

                case UrlFactory.Perimeter.DetectedApps:
                    // Here target is a managed device id, and $expand asks for that device's
                    // detected apps in the same response.
                    return $"{BaseUrl}/deviceManagement/managedDevices/{target}?$expand=detectedApps";

                case UrlFactory.Perimeter.DetectedAppManagedDevices:
                    return $"{BaseUrl}/deviceManagement/detectedApps('{target}')/managedDevices";

                case UrlFactory.Perimeter.Groups:
                    url = "groups";
                    break;

                case UrlFactory.Perimeter.Filters:
                    url = "deviceManagement/assignmentFilters";
                    break;

                case UrlFactory.Perimeter.ManagedDevices:
                    url = "deviceManagement/managedDevices";
                    break;

                case UrlFactory.Perimeter.DeviceEnrollmentConfigurations:
                    url = "deviceManagement/deviceEnrollmentConfigurations";
                    break;

                case UrlFactory.Perimeter.RoleScopeTag:
                    url = "deviceManagement/roleScopeTags";
                    break;

                case UrlFactory.Perimeter.RegisteredApplications:
                    return $"{BaseUrl}/applications(appId='{target}')";

                case UrlFactory.Perimeter.ExportReports:
                    // Without a target this is the export-job collection; with one it addresses
                    // that job as exportJobs('id').
                    return $"{BaseUrl}/deviceManagement/reports/exportJobs" + (string.IsNullOrEmpty(target) ? string.Empty : $"('{target}')");
            }

            return $"{BaseUrl}/{url}/{target}";
        }

        /// <summary>
        /// Only FileManagement builds a path; any other scope returns BaseUrl followed by a
        /// trailing slash.
        /// </summary>
        public string GetUrl(UrlFactory.Perimeter scope, string target1, string target2)
        {
            string url = string.Empty;

            if (scope == UrlFactory.Perimeter.FileManagement)
                url = $"deviceAppManagement/mobileApps/{target1}/microsoft.graph.mobileLobApp/contentVersions/{target2}/Files";

            return $"{BaseUrl}/{url}";
        }

        public string GetUrl(UrlFactory.Perimeter scope, string target1, string target2, string target3)
        {
            string url = string.Empty;

            if (scope == UrlFactory.Perimeter.FileManagement)
                url = $"deviceAppManagement/mobileApps/{target1}/microsoft.graph.mobileLobApp/contentVersions/{target2}/Files/{target3}";

            return $"{BaseUrl}/{url}";
        }

        /// <summary>
        /// Properties are comma-joined into $select, e.g. ["id","displayName"] for ManagedDevices
        /// gives "deviceManagement/managedDevices?$select=id,displayName". Groups ignores the list,
        /// an empty list leaves "$select=" with nothing after it, and an unlisted scope returns
        /// BaseUrl plus a slash.
        /// </summary>
        public string GetUrl(UrlFactory.Perimeter scope, List<string> properties)
        {
            string url = string.Empty;

            switch (scope)
            {
                case UrlFactory.Perimeter.AppManagement:
                    url = $"deviceAppManagement/mobileApps?$select={string.Join(",", properties)}";
                    break;

                case UrlFactory.Perimeter.Groups:
                    url = "groups";
                    break;

                case UrlFactory.Perimeter.ManagedDevices:
                    url = $"deviceManagement/managedDevices?$select={string.Join(",", properties)}";
                    break;

                case UrlFactory.Perimeter.DetectedApps:
                    url = $"deviceManagement/detectedApps?$select={string.Join(",", properties)}";
                    break;
            }

            return $"{BaseUrl}/{url}";
        }
    }
}
