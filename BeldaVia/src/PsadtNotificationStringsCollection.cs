/*
 * Groups the per-language strings; OrganizationName fills prompt tokens, and DefaultLanguage is
 * tried when the requested culture has no match.
 */
using System.Collections.Generic;

namespace BeldaVia
{
    public class PsadtNotificationStringsCollection
    {
        public string DefaultLanguage { get; set; }
        public string OrganizationName { get; set; }
        public BrandingType BrandingType { get; set; }

        public List<PsadtNotificationStrings> NotificationStrings { get; } = new List<PsadtNotificationStrings>();

    }
}
