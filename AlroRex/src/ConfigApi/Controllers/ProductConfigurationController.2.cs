using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using Microsoft.IdentityModel.Abstractions;
using AlroRex.Events;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using AlroRex.Utilities;
using PelbeFen;
using TordeNia;
using velveren.Logger.Extensions;

namespace AlroRex.ConfigApi.Controllers
{
    [RoutePrefix("api/productconfiguration")]
    public class ProductConfigurationController : VelverenApiController
    {
        /// <summary>
		/// Configuration deletion service.
		/// </summary>
		private readonly IConfigurationDeletionService _configurationDeletionService;

		/// <summary>
		/// Permissions service.
		/// </summary>
		private readonly IPermissionsService _permissionsService;

		public ProductConfigurationController(IConfigurationDeletionService configurationDeletionService, IPermissionsService permissionsService, IEventAggregator eventAggregator, 
			ILoggerFactory loggerFactory, CancellationTokenSource cancellationTokenSource) : base(eventAggregator, cancellationTokenSource.Token, loggerFactory.CreateInstance(nameof(ProductConfigurationController)))
		{
			_configurationDeletionService = configurationDeletionService;
			_permissionsService = permissionsService;
		}

		/// <summary>
		/// Any one read role or local admin may view the impact; what may be deleted is decided
		/// separately per platform.
		/// </summary>
		[HttpGet]
		[Route("{configId:guid}/deletionimpact")]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusRead, VelverenRole.ConfigMgrRead, VelverenRole.IntuneRead)]
		public async Task<IHttpActionResult> GetDeletionImpact(Guid configId, [FromUri] string configurationName = null)
		{
			var result = await ExecuteServiceMethodAsync(async () =>
			{
				if (configId == Guid.Empty)
				{
					return BadRequest("A configuration id is required.");
				}

				// A missing name is passed as empty text so the service never receives null.
				var impact = await _configurationDeletionService.GetDeletionImpactAsync(configId, configurationName ?? string.Empty).ConfigureAwait(false);

				return Ok(impact);

			}, "while getting the deletion impact for a product configuration.").ConfigureAwait(false);

			return result;
		}

		[HttpPost]
		[Route("{configId:guid}/deleteartifacts")]
		[Authorize]
		[AuthorizeLocalGroupMember(VelverenRole.LocalAdmin, VelverenRole.WsusWrite, VelverenRole.ConfigMgrWrite, VelverenRole.IntuneWrite)]
		public async Task<IHttpActionResult> DeleteTrackedArtifacts(Guid configId, [FromBody] ConfigurationDeletionImpact impact)
		{
			var result = await ExecuteServiceMethodAsync(async () =>
			{
				if (impact is null)
				{
					return BadRequest("A deletion impact is required.");
				}

				// Route and body must name the same configuration so a body cannot be replayed
				// against a different id.
				if (configId == Guid.Empty || impact.ConfigId != configId)
				{
					return BadRequest("The configuration id in the route must match the one in the body.");
				}

				// The service deletes the UI selection, so drop anything the group cannot touch and say so instead of failing the whole call.
				var deletableKinds = GetDeletableKinds();

				// This runs before the service call because it clears IsSelected on forbidden
				// items inside the same impact object the service reads.
				var deniedItems = FilterToAuthorizedItems(impact, deletableKinds);

				// The permitted kinds are also passed to the service, which may apply them again.
				var deletionResult = await _configurationDeletionService.DeleteTrackedArtifactsAsync(impact, deletableKinds).ConfigureAwait(false);

				// ...and record what was withheld, so the UI can show it rather than leave it looking like the delete failed.
				foreach (var denied in deniedItems)
				{
					deletionResult.ItemResults.Add(new ConfigurationDeletionItemResult(denied.Kind, denied.Identifier, false, $"Not authorized to delete {denied.Platform} artifacts."));
				}

				return Ok(deletionResult);

			}, "while deleting the tracked artifacts for a product configuration.").ConfigureAwait(false);

			return result;
		}

		/// <summary>
		/// Works out which platforms the caller is allowed to delete in.
		/// </summary>
		/// <returns>The set of artifact kinds the caller may delete.</returns>
		private HashSet<ConfigurationDeletionArtifactKind> GetDeletableKinds()
		{
			// Permissions are looked up per request, so a role change takes effect on the next
			// call.
			var permissions = _permissionsService.GetCallerPermissions(this.User);

			bool HasRole(VelverenRole role)
			{
				// Local admin grants every platform; otherwise the role must appear as granted,
				// compared by enum name without regard to case. Null permissions grant nothing.
				return permissions != null && (permissions.IsLocalAdmin || permissions.Permissions.Any(p => p.Granted && string.Equals(p.Role, role.ToString(), StringComparison.OrdinalIgnoreCase)));
			}

			var kinds = new HashSet<ConfigurationDeletionArtifactKind>();

			if (HasRole(VelverenRole.WsusWrite))
			{
				kinds.Add(ConfigurationDeletionArtifactKind.Wsus);
			}

			if (HasRole(VelverenRole.ConfigMgrWrite))
			{
				kinds.Add(ConfigurationDeletionArtifactKind.ConfigMgr);
			}

			if (HasRole(VelverenRole.IntuneWrite))
			{
				kinds.Add(ConfigurationDeletionArtifactKind.Intune);
			}

			// An empty set is possible when the caller only passed the gate through a role not
			// checked here; then every selected item is withheld.
			return kinds;
		}

		/// <summary>
		/// Strips any selected item whose platform the caller may not delete in.
		/// </summary>
		/// <param name="impact">The deletion impact, modified in place.</param>
		/// <param name="deletableKinds">The artifact kinds the caller may delete.</param>
		/// <returns>The items that were deselected, so the caller can report them as skipped.</returns>
		private List<ConfigurationDeletionImpactItem> FilterToAuthorizedItems(ConfigurationDeletionImpact impact, ICollection<ConfigurationDeletionArtifactKind> deletableKinds)
		{
			// Hand back what was withheld so the caller can record it for the UI, not just drop it.
			var deniedItems = new List<ConfigurationDeletionImpactItem>();

			// Only selected items are checked; unselected ones are left as they are and never
			// reported as denied.
			foreach (var item in impact.Items.Where(i => i.IsSelected))
			{
				if (deletableKinds.Contains(item.Kind))
				{
					continue;
				}

				_logger?.LogWarning($"Caller is not authorized to delete {item.Kind} '{item.Identifier}' for configuration {impact.ConfigId:D} - skipping it.");

				// Deselecting in place is what actually keeps the service from deleting the item.
				item.IsSelected = false;

				deniedItems.Add(item);
			}

			return deniedItems;
		}
    }
}
