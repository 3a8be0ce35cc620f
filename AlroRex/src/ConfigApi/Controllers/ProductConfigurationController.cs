using AlroRex.Extensions;
using AlroRex.Services.Interfaces;
using TordeNia;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using System.Web.Http;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Factories;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    /// <summary>
    /// Endpoints used by the RallaTix WebUI (Product configurations).
    ///
    /// GET    /api/productconfiguration/{configId}/deletionimpact   - tracked artifacts that would be deleted together with the configuration
    /// POST   /api/productconfiguration/{configId}/deleteartifacts - deletes the selected tracked artifacts
    /// </summary>
    [RoutePrefix("api/productconfiguration")]
    public class ProductConfigurationController : VelverenApiController
    {
        /// <summary>
        /// Used once per request, together with _permissionsService, to decide which artifact kinds
        /// the caller may delete.
        /// </summary>
        private readonly IConfigurationDeletionService _configurationDeletionService;
        private readonly IPermissionsService _permissionsService;


        public ProductConfigurationController(
            IConfigurationDeletionService configurationDeletionService,
            IPermissionsService permissionsService,
            IEventAggregator eventAggregator,
            ILoggerFactory loggerFactory,
            System.Threading.CancellationTokenSource cancellationTokenSource)
            : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(ProductConfigurationController)))
        {
            _configurationDeletionService = configurationDeletionService;
            _permissionsService = permissionsService;
        }


        /// <summary>
        /// Returns the tracked artifacts that would be deleted together with the specified
        /// configuration. Nothing is changed.
        /// </summary>
        [HttpGet]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead, VelverenRole.ConfigMgrRead, VelverenRole.IntuneRead)]
        [Route("{configId:guid}/deletionimpact")]
        public async Task<IHttpActionResult> GetDeletionImpact(Guid configId, [FromUri] string configurationName = null)
        {
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                // The {configId:guid} constraint still matches Guid.Empty, so that value is
                // rejected explicitly.
                if (configId == Guid.Empty)
                {
                    return BadRequest("A configuration id is required.");
                }

                // A missing configurationName is passed on as an empty string, never as null.
                var impact = await _configurationDeletionService.GetDeletionImpactAsync(configId, configurationName ?? string.Empty).ConfigureAwait(false);
                return Ok(impact);
            }, "while getting the deletion impact for a product configuration.").ConfigureAwait(false);

            return response;
        }

        /// <summary>
        /// Deletes the selected tracked artifacts of the specified configuration. The body carries the
        /// impact; only the items flagged as selected, and of a kind the caller is authorized for, are deleted.
        /// </summary>
        [HttpPost]
        [Authorize]
        [AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite, VelverenRole.ConfigMgrWrite, VelverenRole.IntuneWrite)]
        [Route("{configId:guid}/deleteartifacts")]
        public async Task<IHttpActionResult> DeleteTrackedArtifacts(Guid configId, [FromBody] ConfigurationDeletionImpact impact)
        {
            var response = await ExecuteServiceMethodAsync(async () =>
            {
                // A missing or unreadable body binds to null.
                if (impact == null)
                {
                    return BadRequest("A deletion impact is required.");
                }

                // The route id and body id must agree, so an impact read for one configuration
                // cannot be applied under another configuration's route.
                if (configId == Guid.Empty || impact.ConfigId != configId)
                {
                    return BadRequest("The configuration id in the route must match the one in the body.");
                }

                // Only delete the providers the caller is authorized for; anything selected that is out
                // of scope is reported back as a failed item instead of being deleted (or silently kept).
                var deletableKinds = GetDeletableKinds();
                // This clears IsSelected on out-of-scope items in the impact, so it must run
                // before the deletion call. deletableKinds is also passed to the service.
                var denied = FilterToAuthorizedItems(impact, deletableKinds);

                var result = await _configurationDeletionService.DeleteTrackedArtifactsAsync(impact, deletableKinds).ConfigureAwait(false);

                // Denied items are added after the service results as failures, so the caller sees
                // every item it selected.
                foreach (var deniedItem in denied)
                {
                    result.ItemResults.Add(new ConfigurationDeletionItemResult(deniedItem.Kind, deniedItem.Identifier, false, "Not authorized to delete " + deniedItem.Platform + " artifacts."));
                }

                return Ok(result);
            }, "while deleting the tracked artifacts for a product configuration.").ConfigureAwait(false);

            return response;
        }


        /// <summary>
        /// The artifact providers the authenticated caller is authorized to delete artifacts for,
        /// as "LocalAdmin" or one of the provider's "...Write" permissions. WSUS packages need
        /// 'WsusWrite', ConfigMgr applications need 'ConfigMgrWrite', Intune apps need 'IntuneWrite'.
        /// </summary>
        private HashSet<ConfigurationDeletionArtifactKind> GetDeletableKinds()
        {
            // Taken from the request's principal. If the service returns null, no role matches and
            // the set stays empty.
            var permissions = _permissionsService.GetCallerPermissions(User);

            // LocalAdmin grants every kind. For other roles the permission must be Granted and its
            // Role must match the enum name, ignoring case.
            bool HasRole(VelverenRole role)
            {
                return permissions != null &&
                       (permissions.IsLocalAdmin ||
                        permissions.Permissions.Any(p => p.Granted && string.Equals(p.Role, role.ToString(), StringComparison.OrdinalIgnoreCase)));
            }

            // An empty set means nothing is deletable, so every selected item is reported as
            // denied.
            var deletableKinds = new HashSet<ConfigurationDeletionArtifactKind>();

            if (HasRole(VelverenRole.WsusWrite))
            {
                // WsusUpdate is the 'Kind' for WSUS packages.
                deletableKinds.Add(ConfigurationDeletionArtifactKind.WsusUpdate);
            }
            if (HasRole(VelverenRole.ConfigMgrWrite))
            {
                // ConfigMgrApplication is the 'Kind' for ConfigMgr applications.
                deletableKinds.Add(ConfigurationDeletionArtifactKind.ConfigMgrApplication);
            }
            if (HasRole(VelverenRole.IntuneWrite))
            {
                // IntuneApplication is the 'Kind' for Intune applications.
                deletableKinds.Add(ConfigurationDeletionArtifactKind.IntuneApplication);
            }

            return deletableKinds;
        }

        /// <summary>
        /// Clears the selection of, and returns, the selected items whose kind is outside the set
        /// of deletable (authorized) kinds.
        /// </summary>
        private List<ConfigurationDeletionImpactItem> FilterToAuthorizedItems(ConfigurationDeletionImpact impact, ICollection<ConfigurationDeletionArtifactKind> deletableKinds)
        {
            var denied = new List<ConfigurationDeletionImpactItem>();

            // Only selected items are checked. Unselected items outside the caller's scope are
            // neither changed nor reported.
            foreach (var item in impact.Items.Where(i => i.IsSelected))
            {
                if (!deletableKinds.Contains(item.Kind))
                {
                    _logger?.LogWarning($"Caller is not authorized to delete {item.Kind} '{item.Identifier}' for configuration {impact.ConfigId:D} - skipping it.");
                    // Clearing the selection keeps the service from deleting this item.
                    item.IsSelected = false;
                    denied.Add(item);
                }
            }

            return denied;
        }
    }
}
