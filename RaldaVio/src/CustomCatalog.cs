/*
 * Looks up custom products in an app catalog service and sorts the resulting packages into a
 * tenant's publishing lists. GetSdp fetches a product's base64-encoded package XML, decodes it as
 * UTF-8 and parses it with SoftwareDistributionHandler.ParseXml. GetCustomApplicationPackages
 * calls GetSdp once per search pattern and keeps only published results, and
 * SelectCustomPackagesForPublishing simply forwards to it. SelectCustomPackageForPublishing does
 * this for applications and for updates, fills the matched lists, then copies either every match
 * or, in a selective sync, only PublishNow matches into the to-publish lists.
 */
using AlroRex.Cloud.Api.AppCat;
using AlroRex.Services.Interfaces;
using VellaRix;
using TordeNia;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace RaldaVio
{
    public class CustomCatalog
    {
        /// <summary>
        /// Set once in the constructor; every catalog lookup in this class goes through it.
        /// </summary>
        private readonly IVelverenCatalogService _catalogService;

		public CustomCatalog( IVelverenCatalogService catalogService )
		{
			_catalogService = catalogService;
		}

        /// <summary>
        /// Retrieves the Software Distribution Package (for a custom application) from the app catalog.
        /// </summary>
        public async Task<Microsoft.UpdateServices.Administration.SoftwareDistributionPackage> GetSdp( string productId, CancellationToken cancellationToken )
        {
            Logger.Write( $"Retrieving SDP for product: {productId}", Logger.Severity.Information );

			// The continuation reads task.Result, so a faulted or cancelled fetch surfaces here as
			// an AggregateException, which the per-pattern catch in GetCustomApplicationPackages
			// logs.
			return await _catalogService.GetSdpByIdAsync( productId, cancellationToken )
                .ContinueWith( task =>
                {
					// Malformed base64 makes FromBase64String throw a FormatException, so that
					// product is skipped rather than parsed.
					var base64EncodedBytes = Convert.FromBase64String( task.Result.SdpXml );
                    var result = Encoding.UTF8.GetString( base64EncodedBytes );
                    // At Debug severity the whole decoded package XML is written to the log.
                    Logger.Write( $"Xml received for ProductId: {productId}, {result}", Logger.Severity.Debug );
                    return SoftwareDistributionHandler.ParseXml( result );
                } );
        }

        /// <summary>
        /// Add the tenant specific app and patch patterns to the list to process, mark each as selected app or selected update.
        /// </summary>
        public async Task SelectCustomPackageForPublishing( Tenant tenant, TenantPackagesToProcess packagesToProcess, bool selectiveSync = false, CancellationToken cancellationToken = default )
        {
            // Both the tenant flag and a non-empty list are needed; applications pass true as
            // isSelectedApplication and updates pass false.
            if ( tenant.EnableApplicationsPublishing && tenant.EnabledCustomApplications.Any() )
            {
                var appPackages = await SelectCustomPackagesForPublishing( tenant.EnabledCustomApplications, true, cancellationToken );
                // AddRange appends, so reusing the same packagesToProcess for a second call would
                // duplicate the matched entries.
                packagesToProcess.MatchedCustomApplications.AddRange( appPackages );
            }

            if ( tenant.EnableUpdatesPublishing && tenant.EnabledCustomUpdates.Any() )
            {
                var patchPackages = await SelectCustomPackagesForPublishing( tenant.EnabledCustomUpdates, false, cancellationToken );
                packagesToProcess.MatchedCustomUpdates.AddRange( patchPackages );
            }

            if ( selectiveSync )
            {
                // Selective sync narrows publishing to PublishNow entries only when at least one
                // application or update carries that flag.
                if ( tenant.EnabledCustomApplications.Any( app => app.PublishNow ) || tenant.EnabledCustomUpdates.Any( app => app.PublishNow ) )
                {
                    Logger.Write( "PublishNow flags found in settings.xml for custom Intune applications/updates, running a selective sync", Logger.Severity.Information );
                    if ( tenant.EnableApplicationsPublishing && packagesToProcess.MatchedCustomApplications.Any() )
                    {
                        var filteredIntuneApplications = tenant.EnabledCustomApplications.Where( app => app.PublishNow ).ToList();
                        foreach ( var selectedApp in filteredIntuneApplications )
                            Logger.Write( $"Publish Now requested for custom app {selectedApp.Product} from {selectedApp.Vendor} as Intune application for tenant {tenant.Id}", Logger.Severity.Debug );

                        // A match is kept when its pattern's ProductId equals that of a PublishNow
                        // entry; for example, PublishNow ids A and C against matches A, B, C keep
                        // A and C.
                        var filteredPackages = packagesToProcess.MatchedCustomApplications.Where( b => filteredIntuneApplications.Select( a => a.ProductId ).Contains( b.MatchingSearchPattern.ProductId ) ).ToList();
                        packagesToProcess.CustomApplicationsToPublish.AddRange( filteredPackages );
                    }
                    if ( tenant.EnableUpdatesPublishing && packagesToProcess.MatchedCustomUpdates.Any() )
                    {
                        var filteredIntuneUpdates = tenant.EnabledCustomUpdates.Where( app => app.PublishNow ).ToList();
                        foreach ( var selectedUpdate in filteredIntuneUpdates )
                            Logger.Write( $"Publish Now requested for custom update {selectedUpdate.Product} from {selectedUpdate.Vendor} as an Intune update for tenant {tenant.Id}", Logger.Severity.Debug );

                        var filteredPackages = packagesToProcess.MatchedCustomUpdates.Where( b => filteredIntuneUpdates.Select( a => a.ProductId ).Contains( b.MatchingSearchPattern.ProductId ) ).ToList();
                        packagesToProcess.CustomUpdatesToPublish.AddRange( filteredPackages );
                    }
                    // Returning here stops the code below from also appending every match to the
                    // to-publish lists.
                    return;
                }
                else
                {
                    if ( !tenant.EnabledCustomApplications.Any( app => app.PublishNow ) && !tenant.EnabledCustomUpdates.Any( app => app.PublishNow ) )
                    {
                        Logger.Write( $"Selective Sync triggered, but no custom Intune applications or custom Intune updates marked for Selective Sync. No custom Intune products will be processed for tenant {tenant.AuthenticationSettings.FriendlyName}.", Logger.Severity.Information );
                        // The matched lists stay filled, but nothing is added to either to-publish
                        // list for this tenant.
                        return;
                    }
                }
            }

            // Without selective sync, every matched application is queued for publishing.
            if ( tenant.EnableApplicationsPublishing )
            {
                packagesToProcess.CustomApplicationsToPublish.AddRange( packagesToProcess.MatchedCustomApplications );
            }

            if ( tenant.EnableUpdatesPublishing )
            {
                packagesToProcess.CustomUpdatesToPublish.AddRange( packagesToProcess.MatchedCustomUpdates );
            }
        }

		/// <summary>
		/// Returns all packages for custom search patterns.
		/// </summary>
		public async Task<IList<Package>> SelectCustomPackagesForPublishing(List<SearchPattern> patterns, bool isSelectedApplication, CancellationToken cancellationToken)
		{
			// Just forwards to the private lookup, which holds the loop, filtering and error
			// handling.
			var searchPatterns = await GetCustomApplicationPackages(patterns, isSelectedApplication, cancellationToken);
			return searchPatterns;
		}

		/// <summary>
		/// Gets all the custom application packages we can find.
		/// </summary>
		private async Task<IList<Package>> GetCustomApplicationPackages(List<SearchPattern> enabledPatterns, bool isSelectedApplication, CancellationToken cancellationToken)
		{
			var packages = new List<Package>();

			foreach (var searchPattern in enabledPatterns)
			{
				// Excluded patterns are skipped before any catalog call, with nothing logged.
				if (searchPattern.ExcludedFromAutoEnroll) continue;

				Logger.Write($"Getting SDP for { searchPattern.Vendor }:{ searchPattern.Product } [{ searchPattern.ProductId }]", Logger.Severity.Information);
				try
				{
					// The catalog lookup takes the ProductId as a string, so it is converted here.
					var sdp = await GetSdp(searchPattern.ProductId.ToString(), cancellationToken); 

					// Only Published packages are kept, each marked as a selected application or,
					// from the update list, as a selected update.
					if (sdp.PublicationState == Microsoft.UpdateServices.Administration.PackagePublicationState.Published)
						packages.Add(new Package(sdp, searchPattern, isSelectedApplication: isSelectedApplication));
                    else
                        Logger.Write($"The latest SDP for {searchPattern.Vendor}:{searchPattern.Product} is not marked as Published.", Logger.Severity.Warning);
                }
				catch (Exception ex)
				{
                    // An error for one pattern is logged and the loop moves on, so one failing
                    // product only leaves that product out of the result.
                    Logger.WriteException("while building the list of custom applications to publish", ex);
				} //end try/catch
			} //next searchPattern

			// Can be empty when every pattern is excluded, unpublished or failed; callers then
			// append nothing.
			return packages;
		} //end GetCustomApplicationPackages

	}
}
