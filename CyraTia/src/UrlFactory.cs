/*
 * Builds Microsoft Graph request URLs from a base URL and a Perimeter value, and supplies Escape,
 * which the request filters use to percent-encode query values. Each GetUrl overload maps a
 * perimeter to its resource path: some cases return a finished URL at once, others set a path and
 * fall through to a shared BaseUrl + "/" + path ending. Targets and property names are inserted as
 * given, without Escape.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace CyraTia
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
        /// Maps URI reserved characters to their percent codes. No key is %, a letter or a digit,
        /// so replacement text is never encoded again and the order of replacement does not matter;
        /// spaces and % are left as they are.
        /// </summary>
        private static readonly Dictionary<string, string> RESERVED_CHARACTERS = new Dictionary<string, string>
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
            { "=", "%3D" },
        };

        /// <summary>
        /// E.g. "a&amp;b=(c)" becomes "a%26b%3D%28c%29".
        /// </summary>
        public static string Escape(string value)
        {
            foreach (var element in RESERVED_CHARACTERS)
            {
                value = value.Replace(element.Key, element.Value);
            }

            return value;
        }

        public string GetUrl(Perimeter scope, string target)
        {
            // Cases that return inside the switch build their own shape; the rest end as
            // BaseUrl/perimeter/target, so an empty target leaves a trailing slash, e.g. Groups
            // with "" gives BaseUrl/groups/.
            string perimeter = string.Empty;

            switch (scope)
            {
                case Perimeter.AppManagement:
                    perimeter = "deviceAppManagement/mobileApps";
                    break;

                case Perimeter.Categories:
                    // An empty target lists all app categories; otherwise the categories of that
                    // one app.
                    return BaseUrl + "/deviceAppManagement/" + (string.IsNullOrEmpty(target) ? "mobileAppCategories" : "mobileApps/" + target + "/categories");

                case Perimeter.DetectedApps:
                    return BaseUrl + "/deviceManagement/managedDevices/" + target + "?$expand=detectedApps";

                case Perimeter.DetectedAppManagedDevices:
                    return BaseUrl + "/deviceManagement/detectedApps('" + target + "')/managedDevices";

                case Perimeter.FileManagement:
                    // This overload always addresses content version 1; the four-argument overload
                    // takes the version.
                    return BaseUrl + "/deviceAppManagement/mobileApps/" + target + "/microsoft.graph.mobileLobApp/contentVersions/1/Files";

                case Perimeter.Groups:
                    perimeter = "groups";
                    break;

                case Perimeter.Filters:
                    perimeter = "deviceManagement/assignmentFilters";
                    break;

                case Perimeter.ManagedDevices:
                    perimeter = "deviceManagement/managedDevices";
                    break;

                case Perimeter.DeviceEnrollmentConfigurations:
                    perimeter = "deviceManagement/deviceEnrollmentConfigurations";
                    break;

                case Perimeter.RoleScopeTag:
                    perimeter = "deviceManagement/roleScopeTags";
                    break;

                case Perimeter.RegisteredApplications:
                    return BaseUrl + "/applications(appId='" + target + "')";

                case Perimeter.ExportReports:
                    // Without a target the jobs collection; with one, the job addressed by key,
                    // e.g. exportJobs('abc').
                    return BaseUrl + "/deviceManagement/reports/exportJobs" + (string.IsNullOrEmpty(target) ? string.Empty : "('" + target + "')");

            }

            return BaseUrl + "/" + perimeter + "/" + target;
        }

        public string GetUrl(Perimeter scope, string target1, string target2, string target3)
        {
            string perimeter = string.Empty;

            // Only FileManagement is handled, other scopes give BaseUrl with a lone slash; e.g.
            // ("a1","3","f9") yields
            // BaseUrl/deviceAppManagement/mobileApps/a1/microsoft.graph.mobileLobApp/contentVersions/3/Files/f9.
            if (scope == Perimeter.FileManagement)
            {
                perimeter = "deviceAppManagement/mobileApps/" + target1 + "/microsoft.graph.mobileLobApp/contentVersions/" + target2 + "/Files/" + target3;
            }

            return BaseUrl + "/" + perimeter;
        }

        public string GetUrl(Perimeter scope, List<string> properties)
        {
            string perimeter = string.Empty;

            // Properties are comma-joined into $select, e.g. id and deviceName give
            // ?$select=id,deviceName; Groups ignores the list, and unhandled scopes give BaseUrl
            // followed by a slash.
            switch (scope)
            {
                case Perimeter.AppManagement:
                    perimeter = "deviceAppManagement/mobileApps?$select=" + string.Join(",", properties);
                    break;

                case Perimeter.Groups:
                    perimeter = "groups";
                    break;

                case Perimeter.ManagedDevices:
                    perimeter = "deviceManagement/managedDevices?$select=" + string.Join(",", properties);
                    break;
                    
                case Perimeter.DetectedApps:
                    perimeter = "deviceManagement/detectedApps?$select=" + string.Join(",", properties);
                    break;
            }

            return BaseUrl + "/" + perimeter;
        }
    }
}
