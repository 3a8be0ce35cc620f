/*
 * Describes one notification webhook: a label and URL, a message category and messaging system,
 * flags that choose which notification kinds to include, and product and tenant lists. The
 * constructors chain, so the flagged and messaging-system overloads set label, URL and category
 * first. Clone gives the copy its own lists.
 */
using System;
using System.Collections.Generic;
using static PelbeFen.Enums;
using TorriLor;
using evlaDex.Shared.Models;
using TordeNia.Intune;

namespace TordeNia
{
    public class NotificationWebhook : Model<NotificationWebhook>
    {
        /// <summary>
        /// The list setters are private, so outside code changes the list contents rather than
        /// replacing the lists; only Clone swaps in new ones.
        /// </summary>
        public List<string> ConfigMgrProducts { get; private set; } = new List<string>();
        /// <summary>
        /// All include flags default to true, so the short constructors leave every notification
        /// kind switched on.
        /// </summary>
        public bool IncludeAlertNotifications { get; set; } = true;
        public bool IncludeConfigMgrNotifications { get; set; } = true;
        public bool IncludeIntuneAppNotifications { get; set; } = true;
        public bool IncludeIntuneUpdateNotifications { get; set; } = true;
        public bool IncludeUpdateNotifications { get; set; } = true;
        public List<string> IntuneAppProducts { get; private set; } = new List<string>();
        public List<string> IntuneUpdateProducts { get; private set; } = new List<string>();
        public bool PerProductNotifications { get; set; } = true;
        public List<Tenant> Tenants { get; private set; } = new List<Tenant>();
        public List<string> WsusProducts { get; private set; } = new List<string>();

        /// <summary>
        /// Default constructor, more or less for serialization.
        /// </summary>
        public NotificationWebhook()
        {
        }

        public NotificationWebhook(string label, string webHook, NotificationCategory notifyLevel)
        {
            Label = label;
            WebHook = webHook;
            MessageCategory = notifyLevel;
        }

        public NotificationWebhook(string label, string webHook, NotificationCategory notifyLevel, bool includeAlerts, bool includeWsusProducts, bool includeConfigMgrProducts, bool includeIntuneAppProducts, bool includeIntuneUpdateProducts) : this(label, webHook, notifyLevel)
        {
            IncludeAlertNotifications = includeAlerts;
            // The includeWsusProducts argument sets IncludeUpdateNotifications; the other
            // arguments map to the properties with matching names.
            IncludeUpdateNotifications = includeWsusProducts;
            IncludeConfigMgrNotifications = includeConfigMgrProducts;
            IncludeIntuneAppNotifications = includeIntuneAppProducts;
            IncludeIntuneUpdateNotifications = includeIntuneUpdateProducts;
        }

        public NotificationWebhook(string label, string webHook, NotificationCategory notifyLevel, MessagingSystem messagingSystem) : this(label, webHook, notifyLevel)
        {
            // MessagingSystem is set only here; the other constructors leave it at the enum's
            // default value.
            MessagingSystem = messagingSystem;
        }

        public string Label { get; set; }
        public NotificationCategory MessageCategory { get; set; }
        public MessagingSystem MessagingSystem { get; set; }
        public string WebHook { get; set; }

        public override NotificationWebhook Clone()
        {
            // MemberwiseClone copies the flags, strings and enum values, but the lists would still
            // be shared, so each one is rebuilt below.
            NotificationWebhook clonedWebhook = (NotificationWebhook)this.MemberwiseClone();

            clonedWebhook.Tenants = new List<Tenant>();
            foreach (Tenant tenant in this.Tenants)
            {
                // Tenants get a new list filled with each tenant's Clone() result.
                clonedWebhook.Tenants.Add(tenant.Clone());
            }

            clonedWebhook.WsusProducts = new List<string>();
            foreach (String product in this.WsusProducts)
            {
                // Strings are immutable, so adding the same references gives a list that is
                // independent of the original.
                clonedWebhook.WsusProducts.Add(product);
            }

            clonedWebhook.ConfigMgrProducts = new List<string>();
            foreach (String product in this.ConfigMgrProducts)
            {
                clonedWebhook.ConfigMgrProducts.Add(product);
            }

            clonedWebhook.IntuneAppProducts = new List<string>();
            foreach (String product in this.IntuneAppProducts)
            {
                clonedWebhook.IntuneAppProducts.Add(product);
            }

            clonedWebhook.IntuneUpdateProducts = new List<string>();
            foreach (String product in this.IntuneUpdateProducts)
            {
                clonedWebhook.IntuneUpdateProducts.Add(product);
            }

            return clonedWebhook;
        }

        /// <summary>
        /// Packs Label and WebHook, in that order, into Item1 and Item2.
        /// </summary>
        public Tuple<string, string> ToTuple()
        {
            return new Tuple<string, string>(this.Label, this.WebHook);
        }
    }
}
