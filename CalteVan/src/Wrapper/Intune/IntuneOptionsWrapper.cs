/*
 * Gives a view of one Intune tenant inside CoreSettings, chosen by the tenant id fixed at
 * construction. The tenant lookup runs again on every access. The auth and publishing wrappers are
 * built lazily around what Clone() returns and are then cached. Assigning through a setter writes
 * the new wrapper's model back onto the tenant and raises a change notification.
 */
using System;
using System.Linq;
using AlroRex.Settings;
using TordeNia.Intune;

namespace CalteVan.Wrapper.Intune
{
    public class IntuneOptionsWrapper : ModelWrapper<CoreSettings>
    {
        private readonly Guid _tenantId;
        private TenantAuthWrapper _tenantAuthWrapper;
        private PublishingOptionsWrapper _publishingOptionsWrapper;

        public IntuneOptionsWrapper(CoreSettings model, Guid tenantId) : base(model)
        {
            _tenantId = tenantId;
        }

        /// <summary>
        /// Null when the settings, the tenant list or a tenant with a matching id is absent; if ids
        /// repeat, the first match wins.
        /// </summary>
        private Tenant SelectedTenant => Model?.IntuneTenants?.FirstOrDefault(t => t.Id == _tenantId);

        public Guid TenantId => _tenantId;

        public TenantAuthWrapper TenantAuth
        {
            get
            {
                // If the tenant has no auth settings, null is returned and nothing is cached, so a
                // later read tries again.
                if (_tenantAuthWrapper == null)
                {
                    if (SelectedTenant?.AuthenticationSettings != null)
                        _tenantAuthWrapper = new TenantAuthWrapper(SelectedTenant.AuthenticationSettings.Clone());
                }
                return _tenantAuthWrapper;
            }
            set
            {
                // Without a matching tenant the assignment is ignored and no notification is
                // raised.
                if (SelectedTenant == null) return;
                SelectedTenant.AuthenticationSettings = value?.Model;
                _tenantAuthWrapper = value;
                RaisePropertyChanged(nameof(TenantAuth));
            }
        }

        public PublishingOptionsWrapper PublishingOptions
        {
            get
            {
                if (_publishingOptionsWrapper == null)
                {
                    if (SelectedTenant?.PublishingSettings != null)
                        _publishingOptionsWrapper = new PublishingOptionsWrapper(SelectedTenant.PublishingSettings.Clone());
                }
                return _publishingOptionsWrapper;
            }
            set
            {
                if (SelectedTenant == null) return;
                SelectedTenant.PublishingSettings = value.Model;
                _publishingOptionsWrapper = value;
                RaisePropertyChanged(nameof(PublishingOptions));
            }
        }

        /// <summary>
        /// Strict lookup that throws ArgumentNullException when settings or its tenant list is
        /// null, and ArgumentException when no tenant has the id.
        /// </summary>
        public static Tenant FindTenantRequired(CoreSettings settings, Guid tenantId)
        {
            if (settings?.IntuneTenants == null)
                throw new ArgumentNullException(nameof(settings));

            var tenant = settings.IntuneTenants.FirstOrDefault(t => t.Id == tenantId);
            if (tenant == null)
                throw new ArgumentException($"Tenant '{tenantId}' was not found in CoreSettings.", nameof(tenantId));

            return tenant;
        }
    }
}
