/*
 * Wraps a notification webhook model for a UI and exposes its fields as change-notifying
 * properties that read and write through the base wrapper's GetValue and SetValue. Setters for
 * lists and for the messaging system also raise change events for the derived count, icon and mask
 * properties, so bindings to those refresh. Validation covers the label, the webhook URL and the
 * five notification-type flags. The flags share one rule, so a change to any flag revalidates all
 * five. The constructor runs the full validation once, so a new wrapper carries its errors before
 * any edit.
 */
using AlroRex.UI.Services;
using TordeNia;
using TordeNia.Intune;
using CalteVan.Wrapper.Interfaces;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;

namespace CalteVan.Wrapper
{
    public class NotificationWebhookWrapper : ModelWrapper<NotificationWebhook>, ISelectable, INotifyPropertyChanged
    {
        private bool _isSelected;
        /// <summary>
        /// Optional, and may be null; each validation that uses it has a built-in fallback message
        /// or check for that case.
        /// </summary>
        private IValidationService _validationService;

        /// <summary>
        /// The five flag property names that share the "at least one notification type" rule, used
        /// to revalidate them together.
        /// </summary>
        private static readonly string[] _notificationTypeProperties = new[]
        {
            nameof(IncludeUpdateNotifications),
            nameof(IncludeConfigMgrNotifications),
            nameof(IncludeIntuneAppNotifications),
            nameof(IncludeIntuneUpdateNotifications),
            nameof(IncludeAlertNotifications)
        };

        /// <summary>
        /// ValidateAll runs only after the service is stored, so the first validation pass can
        /// already use it.
        /// </summary>
        public NotificationWebhookWrapper(NotificationWebhook model, IValidationService validationService = null) : base(model)
        {
            _validationService = validationService;
            ValidateAll();
        }

        public List<string> ConfigMgrProducts
        {
            get => GetValue<List<string>>(nameof(ConfigMgrProducts));
            set
            {
                SetValue(value, nameof(ConfigMgrProducts));
                // The count is a computed property with no setter of its own, so its change must
                // be raised here for bound views to update.
                RaisePropertyChanged("ConfigMgrProductsCount");
            }
        }

        public int ConfigMgrProductsCount => ConfigMgrProducts.Count;

        public bool IncludeAlertNotifications
        {
            get => GetValue<bool>(nameof(IncludeAlertNotifications));
            set
            {
                SetValue(value, nameof(IncludeAlertNotifications));
                // Each flag setter revalidates every flag, not just its own. If only alerts are on
                // and this turns them off, all five flags get the error. Turning any one back on
                // clears it from all five.
                RevalidateNotificationTypes();
            }
        }

        public bool IncludeConfigMgrNotifications
        {
            get => GetValue<bool>(nameof(IncludeConfigMgrNotifications));
            set
            {
                SetValue(value, nameof(IncludeConfigMgrNotifications));
                RevalidateNotificationTypes();
            }
        }

        public bool IncludeIntuneAppNotifications
        {
            get => GetValue<bool>(nameof(IncludeIntuneAppNotifications));
            set
            {
                SetValue(value, nameof(IncludeIntuneAppNotifications));
                RevalidateNotificationTypes();
            }
        }

        public bool IncludeIntuneUpdateNotifications
        {
            get => GetValue<bool>(nameof(IncludeIntuneUpdateNotifications));
            set
            {
                SetValue(value, nameof(IncludeIntuneUpdateNotifications));
                RevalidateNotificationTypes();
            }
        }

        public bool IncludeUpdateNotifications
        {
            get => GetValue<bool>(nameof(IncludeUpdateNotifications));
            set
            {
                SetValue(value, nameof(IncludeUpdateNotifications));
                RevalidateNotificationTypes();
            }
        }

        public List<string> IntuneAppProducts
        {
            get => GetValue<List<string>>(nameof(IntuneAppProducts));
            set
            {
                SetValue(value, nameof(IntuneAppProducts));
                RaisePropertyChanged("IntuneAppProductsCount");
            }
        }

        public int IntuneAppProductsCount => IntuneAppProducts.Count;

        public List<string> IntuneUpdateProducts
        {
            get => GetValue<List<string>>(nameof(IntuneUpdateProducts));
            set
            {
                SetValue(value, nameof(IntuneUpdateProducts));
                RaisePropertyChanged("IntuneUpdateProductsCount");
            }
        }

        public int IntuneUpdateProductsCount => IntuneUpdateProducts.Count;

        public bool IsSelected
        {
            get => _isSelected;
            set => SetProperty(ref _isSelected, value);
        }

        /// <summary>
        /// Built by joining the webhook and label with a hyphen, e.g. WebHook "hook" and Label
        /// "Ops" give "hook-Ops".
        /// </summary>
        public string Id => WebHook + "-" + Label;

        public string Label
        {
            get => GetValue<string>(nameof(Label));
            set => SetValue(value, nameof(Label));
        }

        public PelbeFen.Enums.NotificationCategory MessageCategory
        {
            get => GetValue<PelbeFen.Enums.NotificationCategory>(nameof(MessageCategory));
            set => SetValue(value, nameof(MessageCategory));
        }

        public PelbeFen.Enums.MessagingSystem MessagingSystem
        {
            get => GetValue<PelbeFen.Enums.MessagingSystem>(nameof(MessagingSystem));
            set
            {
                SetValue(value, nameof(MessagingSystem));
                // PlatformIcon is computed from MessagingSystem, so its change is raised here too.
                RaisePropertyChanged("PlatformIcon");
            }
        }

        public bool PerProductNotifications
        {
            get => GetValue<bool>(nameof(PerProductNotifications));
            set => SetValue(value, nameof(PerProductNotifications));
        }

        public string PlatformIcon
        {
            get
            {
                PelbeFen.Enums.MessagingSystem platform = MessagingSystem;
                // Enum values ordered from zero up to, but not including, Slack get the Teams
                // logo. Slack itself gets the Slack logo. Any other value, including negatives or
                // values past Slack, falls through to the Proxy image.
                if (platform >= 0 && platform < PelbeFen.Enums.MessagingSystem.Slack)
                    return "/RallaTix-UI;component/UIResources/MS_Teams_Logo.png";
                if (platform != PelbeFen.Enums.MessagingSystem.Slack)
                    return "/RallaTix-UI;component/UIResources/Proxy.png";
                return "/RallaTix-UI;component/UIResources/Slack_Logo.png";
            }
        }

        public int TenantCount => Tenants.Count;

        public List<Tenant> Tenants
        {
            get => GetValue<List<Tenant>>(nameof(Tenants));
            set
            {
                SetValue(value, nameof(Tenants));
                RaisePropertyChanged("TenantCount");
            }
        }

        /// <summary>
        /// Joins tenant friendly names with a bare comma and no space, e.g. "A,B".
        /// </summary>
        public string TenantsDisplay => string.Join(",", Tenants.Select(x => x.AuthenticationSettings.FriendlyName));

        public string WebHook
        {
            get => GetValue<string>(nameof(WebHook));
            set
            {
                SetValue(value, nameof(WebHook));
                // The mask state depends only on WebHook, so it must be re-raised whenever WebHook
                // is set.
                RaisePropertyChanged(nameof(IsWebHookMasked));
            }
        }

        public bool IsWebHookMasked
        {
            // True only when WebHook is exactly this fixed run of bullet characters under an
            // ordinal comparison. In that case URL validation is skipped entirely.
            get => string.Equals(WebHook, "••••••••••••••••••••••••••••••••", StringComparison.Ordinal);
        }

        public List<string> WsusProducts
        {
            get => GetValue<List<string>>(nameof(WsusProducts));
            set
            {
                SetValue(value, nameof(WsusProducts));
                RaisePropertyChanged("WsusProductsCount");
            }
        }

        public int WsusProductsCount => WsusProducts.Count;

        /// <summary>
        /// Placeholder label that validation rejects as unchosen, matched ignoring case.
        /// </summary>
        public static readonly string defaultLabel = "<Webhook Label>";

        /// <summary>
        /// Yields zero or more error messages for one property name. Names not listed in the switch
        /// yield nothing.
        /// </summary>
        protected override IEnumerable<string> ValidateProperty(string propertyName)
        {
            switch (propertyName)
            {
                case nameof(IncludeUpdateNotifications):
                case nameof(IncludeConfigMgrNotifications):
                case nameof(IncludeIntuneAppNotifications):
                case nameof(IncludeIntuneUpdateNotifications):
                case nameof(IncludeAlertNotifications):
                    // The same message is yielded for whichever flag is being validated, since the
                    // rule looks at all five together.
                    if (!HasAtLeastOneNotificationType)
                        yield return "Please enable at least one notification type";
                    break;

                case nameof(Label):
                    if (string.IsNullOrWhiteSpace(Label))
                    {
                        // A blank label uses the service's required-field message when a service
                        // is present, else the fixed text. A label equal to defaultLabel in any
                        // casing, e.g. "<webhook label>", gets a separate error.
                        var error = _validationService?.ValidateRequired(Label, "Webhook label")
                                    ?? "Webhook label is required";
                        yield return error;
                    }
                    else if (string.Equals(Label, defaultLabel, StringComparison.OrdinalIgnoreCase))
                        yield return "Please specify a label for the notification webhook";
                    break;

                case nameof(WebHook):
                    if (!IsWebHookMasked)
                    {
                        if (_validationService != null)
                        {
                            // With a service, URL checking is left to the service and its error,
                            // if any, is passed on. Without one, a blank value or a value that is
                            // not an absolute URI fails. For example, a relative path like "a/b"
                            // fails.
                            var error = _validationService.ValidateUrl(WebHook, false);
                            if (error != null) yield return error;
                        }
                        else
                        {
                            if (string.IsNullOrWhiteSpace(WebHook))
                                yield return "Please provide a valid URL";
                            else if (!Uri.TryCreate(WebHook, UriKind.Absolute, out _))
                                yield return "Please provide a valid URL";
                        }
                    }
                    break;
            }
        }

        private bool HasAtLeastOneNotificationType =>
            IncludeUpdateNotifications || IncludeConfigMgrNotifications ||
            IncludeIntuneAppNotifications || IncludeIntuneUpdateNotifications || IncludeAlertNotifications;

        private void RevalidateNotificationTypes()
        {
            foreach (var prop in _notificationTypeProperties)
                Revalidate(prop);
        }

        /// <summary>
        /// Public so callers can force a full pass. It covers the label, the webhook and every
        /// notification flag, but not the product lists, tenants or other fields.
        /// </summary>
        public void ValidateAll()
        {
            Revalidate(nameof(Label));
            Revalidate(nameof(WebHook));
            RevalidateNotificationTypes();
        }
    }
}
