using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using NorviNor;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace AlroRex.Publishing.Intune
{
    /// <summary>
    /// The notes of an app published by the service carry the catalog package id under a tag of its
    /// kind: "PmpAppId:", "PmpCustomAppId:", "PmpUpdateId:" or "PmpCustomUpdateId:".
    /// </summary>
    public static partial class IntuneSynchronizationHelper
    {
        private const string GuidPattern = "[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}";

        public static string ExtractFirstAppGuid(string notes, VelverenLogger logger = null) => ExtractFirstGuid("PmpAppId:", notes, logger);

        public static string ExtractFirstCustomAppGuid(string notes, VelverenLogger logger = null) => ExtractFirstGuid("PmpCustomAppId:", notes, logger);

        public static string ExtractFirstUpdateGuid(string notes, VelverenLogger logger = null) => ExtractFirstGuid("PmpUpdateId:", notes, logger);

        public static string ExtractFirstCustomUpdateGuid(string notes, VelverenLogger logger = null) => ExtractFirstGuid("PmpCustomUpdateId:", notes, logger);

        public static List<Win32LoBApp> FilterApplications(List<Win32LoBApp> apps) => Filter(apps, "PmpAppId:");

        public static List<Win32LoBApp> FilterCustomApplications(List<Win32LoBApp> apps) => Filter(apps, "PmpCustomAppId:");

        public static List<Win32LoBApp> FilterUpdates(List<Win32LoBApp> apps) => Filter(apps, "PmpUpdateId:");

        public static List<Win32LoBApp> FilterCustomUpdates(List<Win32LoBApp> apps) => Filter(apps, "PmpCustomUpdateId:");

        /// <summary>The product's Intune naming convention with its tokens (%VendorName%, %Version%, …) replaced.</summary>
        public static string ApplyNamingConvention(Package package, VelverenLogger logger = null) =>
            ApplyNamingConvention(package.MatchingSearchPattern.IntuneNamingConvention, package, logger);

        public static string ApplyNamingConvention(string text, Package package, VelverenLogger logger = null)
        {
            string result = SynchronizationHelper.ReplaceTokens(package, text ?? string.Empty, false);
            logger?.LogDebug($"[{text}] becomes [{result}].");
            return result;
        }

        private static string ExtractFirstGuid(string tag, string notes, VelverenLogger logger)
        {
            var match = Regex.Match(notes ?? string.Empty, Regex.Escape(tag) + "(" + GuidPattern + ")");
            if (!match.Success)
            {
                logger?.LogDebug($"No {tag} tag in the notes [{notes}].");
                return string.Empty;
            }

            return match.Groups[1].Value;
        }

        private static List<Win32LoBApp> Filter(List<Win32LoBApp> apps, string tag) =>
            apps.Where(app => !string.IsNullOrEmpty(ExtractFirstGuid(tag, app.notes, null))).ToList();
    }
}
