/*
 * Builds Graph request URLs by joining BaseUrl with a path chosen by Perimeter and caller-supplied
 * ids. Escape separately percent-encodes reserved characters. The three GetUrl overloads take a
 * single target, three targets for content-file paths, or a property list for $select queries.
 * GetUrl concatenates targets as given and never escapes them itself.
 */
using System.Collections.Generic;

namespace AlroRex.Intune
{
    public class UrlFactory
    {
        public enum Perimeter
        {
            AppManagement,
            Categories,
            DetectedApps,
            FileManagement,
            Groups,
            Filters,
            ManagedDevices,
            DeviceEnrollmentConfigurations,
            RoleScopeTag,
            DetectedAppManagedDevices,
            RegisteredApplications,
            ExportReports
        }

        public UrlFactory(string baseUrl)
        {
            BaseUrl = baseUrl;
        }

        public string BaseUrl { get; private set; }

        /// <summary>
        /// Replaces each reserved character with its percent code, so "a/b?c" becomes "a%2Fb%3Fc".
        /// The replacements contain only '%' and hex digits, none of which are keys, so the table's
        /// iteration order cannot change the result. A null value throws at Replace.
        /// </summary>
        public static string Escape(string value)
        {
            foreach (var character in RESERVED_CHARACTERS)
            {
                value = value.Replace(character.Key, character.Value);
            }

            return value;
        }

        /// <summary>
        /// Early-return cases embed the target in a full path. The other cases fall through to
        /// BaseUrl/segment/target. For example, Groups with "abc" gives BaseUrl + "/groups/abc",
        /// and an empty or null target leaves a trailing slash.
        /// </summary>
        public string GetUrl(Perimeter scope, string target)
        {
            var urlBuilder = string.Empty;

            switch (scope)
            {
                case Perimeter.AppManagement:
                    urlBuilder = "deviceAppManagement/mobileApps";
                    break;
                case Perimeter.Categories:
                    // An empty target lists all categories. A target "x" gives
                    // BaseUrl/deviceAppManagement/mobileApps/x/categories.
                    return BaseUrl + "/deviceAppManagement/" + (string.IsNullOrEmpty(target) ? "mobileAppCategories" : "mobileApps/" + target + "/categories");
                case Perimeter.DetectedApps:
                    return BaseUrl + "/deviceManagement/managedDevices/" + target + "?$expand=detectedApps";
                case Perimeter.DetectedAppManagedDevices:
                    return BaseUrl + "/deviceManagement/detectedApps('" + target + "')/managedDevices";
                case Perimeter.FileManagement:
                    // The content version is fixed at 1 here. The three-target overload lets the
                    // caller choose it.
                    return BaseUrl + "/deviceAppManagement/mobileApps/" + target + "/microsoft.graph.mobileLobApp/contentVersions/1/Files";
                case Perimeter.Groups:
                    urlBuilder = "groups";
                    break;
                case Perimeter.Filters:
                    urlBuilder = "deviceManagement/assignmentFilters";
                    break;
                case Perimeter.ManagedDevices:
                    urlBuilder = "deviceManagement/managedDevices";
                    break;
                case Perimeter.DeviceEnrollmentConfigurations:
                    urlBuilder = "deviceManagement/deviceEnrollmentConfigurations";
                    break;
                case Perimeter.RoleScopeTag:
                    urlBuilder = "deviceManagement/roleScopeTags";
                    break;
                case Perimeter.RegisteredApplications:
                    return BaseUrl + "/applications(appId='" + target + "')";
                case Perimeter.ExportReports:
                    // Target "r1" gives .../exportJobs('r1'), and an empty target gives the bare
                    // collection.
                    return BaseUrl + "/deviceManagement/reports/exportJobs" + (string.IsNullOrEmpty(target) ? string.Empty : "('" + target + "')");

            }

            // Every enum member is handled above. A cast value outside the enum leaves urlBuilder
            // empty and yields BaseUrl + "//" + target.
            return BaseUrl + "/" + urlBuilder + "/" + target;
        }

        /// <summary>
        /// Only FileManagement builds a path. For example, ("a1", "2", "f9") gives
        /// BaseUrl/deviceAppManagement/mobileApps/a1/microsoft.graph.mobileLobApp/contentVersions/2/Files/f9.
        /// Any other scope returns BaseUrl plus a lone slash.
        /// </summary>
        public string GetUrl(Perimeter scope, string target1, string target2, string target3)
        {
            var urlBuilder = string.Empty;

            if (scope == Perimeter.FileManagement)
                urlBuilder = "deviceAppManagement/mobileApps/" + target1 + "/microsoft.graph.mobileLobApp/contentVersions/" + target2 + "/Files/" + target3;

            return BaseUrl + "/" + urlBuilder;
        }

        /// <summary>
        /// Property names are comma-joined into $select, so ManagedDevices with [id, deviceName]
        /// gives BaseUrl/deviceManagement/managedDevices?$select=id,deviceName. Groups ignores the
        /// list, and unlisted scopes return BaseUrl + "/". An empty list leaves "?$select=" with
        /// nothing after it, and a null list throws in string.Join.
        /// </summary>
        public string GetUrl(Perimeter scope, List<string> properties)
        {
            var urlBuilder = string.Empty;

            switch (scope)
            {
                case Perimeter.AppManagement:
                    urlBuilder = "deviceAppManagement/mobileApps?$select=" + string.Join(",", properties);
                    break;
                case Perimeter.Groups:
                    urlBuilder = "groups";
                    break;
                case Perimeter.ManagedDevices:
                    urlBuilder = "deviceManagement/managedDevices?$select=" + string.Join(",", properties);
                    break;
                case Perimeter.DetectedApps:
                    urlBuilder = "deviceManagement/detectedApps?$select=" + string.Join(",", properties);
                    break;
            }

            return BaseUrl + "/" + urlBuilder;
        }

        /// <summary>
        /// Eighteen characters map to their uppercase percent codes. The static initializer runs
        /// before Escape's first use, even though the field is declared last.
        /// </summary>
        static readonly Dictionary<string, string> RESERVED_CHARACTERS = new Dictionary<string, string>
        {
            { ":", "%3A" },
            { "/", "%2F" },
            { "?", "%3F" },
            { "#", "%23" },
            { "[", "%5B" },
            { "]", "%5D" },
            { "@", "%40" },
            { "!", "%21" },
            { "$", "%24" },
            { "&", "%26" },
            { "'", "%27" },
            { "(", "%28" },
            { ")", "%29" },
            { "*", "%2A" },
            { "+", "%2B" },
            { ",", "%2C" },
            { ";", "%3B" },
            { "=", "%3D" }
        };
    }
}
