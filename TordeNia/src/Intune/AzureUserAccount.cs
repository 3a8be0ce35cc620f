/*
 * Models a Graph user directory object with profile, contact and organisation fields, each null
 * unless set. ToString prefixes the display name with User:, and @odata.type defaults to
 * #microsoft.graph.user.
 */
using System;
using System.Runtime.CompilerServices;
using Newtonsoft.Json;

namespace TordeNia.Intune
{
    public class AzureUserAccount : AzureDirectoryObject
    {
        public bool? accountEnabled { get; set; }
        public string[] businessPhones { get; set; }
        public string city { get; set; }
        /// <summary>
        /// Nullable, unlike createdDateTime on groups and filters, so an absent value stays null
        /// rather than DateTime.MinValue.
        /// </summary>
        public DateTime? createdDateTime { get; set; }
        public string companyName { get; set; }
        public string country { get; set; }
        public string department { get; set; }
        public string employeeId { get; set; }
        public string faxNumber { get; set; }
        public string givenName { get; set; }
        public string jobTitle { get; set; }
        public string mail { get; set; }
        /// <summary>
        /// Unlike AzureGroup, no random nickname is generated here; it stays null until set.
        /// </summary>
        public string mailNickname { get; set; }
        public string mobilePhone { get; set; }
        public string postalCode { get; set; }
        public string state { get; set; }
        public string streetAddress { get; set; }
        public string surname { get; set; }
        public string userPrincipalName { get; set; }
        public string userType { get; set; }

        public override string ToString()
        {
            return "User:" + this.displayName;
        }

        [JsonProperty("@odata.type")]
        public string odatatype { get; set; } = "#microsoft.graph.user";
    }
}
