/*
 * A flat, settable record describing one app listing, with dates and Assigned kept as strings
 * rather than parsed values. AppIdentifier defaults to Guid.Empty and FeaturedApp to false until
 * set.
 */
using System;
using System.Diagnostics.CodeAnalysis;

namespace TordeNia.Intune
{
    public class AppListItem
    {
        public string Name { get; set; }
        public string Publisher { get; set; }
        public string Platform { get; set; }
        public string Status { get; set; }
        public string Type { get; set; }
        public string Version { get; set; }
        public string Description { get; set; }
        public string Developer { get; set; }
        public bool FeaturedApp { get; set; }
        public string Notes { get; set; }
        public string Owner { get; set; }
        public string DateCreated { get; set; }
        public string LastModified { get; set; }
        public string ExpirationDate { get; set; }
        public string MoreInformationURL { get; set; }
        public string PrivacyInformationURL { get; set; }
        public string StoreURL { get; set; }
        public string Assigned { get; set; }
        public Guid AppIdentifier { get; set; }

        public override string ToString()
        {
            // Plain concatenation, so null parts print as empty. Publisher "P", Name "N", Version
            // "1.0" and Assigned "Yes" give "AppListItem: P: N (1.0) Assigned: Yes".
            return "AppListItem: " + this.Publisher + ": " + this.Name + " (" + this.Version + ") Assigned: " + this.Assigned;
        }
    }
}
