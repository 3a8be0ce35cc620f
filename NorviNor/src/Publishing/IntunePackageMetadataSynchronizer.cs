using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Repositories.Interfaces;
using TordeNia;
using TordeNia.Intune;
using velveren.Logger;
using velveren.Logger.Extensions;

namespace NorviNor.Publishing
{
    /// <summary>
    /// Brings the store metadata of an app already published in Intune in line with its catalog
    /// package: publisher, information and privacy links. Only the properties that differ are sent.
    /// A custom update takes its publisher from its own package; a catalog one from its product.
    /// </summary>
    public class IntunePackageMetadataSynchronizer
    {
        private readonly IIntuneRepository _intuneService;
        private readonly Win32LoBApp _publishedApp;
        private readonly Package _package;
        private readonly bool _intunePackageIsACustomUpdate;
        private readonly VelverenLogger _logger;

        public IntunePackageMetadataSynchronizer(IIntuneRepository intuneService, Win32LoBApp publishedApp, Package package, bool intunePackageIsACustomUpdate, ILoggerFactory loggerFactory)
        {
            _intuneService = intuneService;
            _publishedApp = publishedApp;
            _package = package;
            _intunePackageIsACustomUpdate = intunePackageIsACustomUpdate;
            _logger = loggerFactory?.CreateInstance(nameof(IntunePackageMetadataSynchronizer));
        }

        public async Task Synchronize()
        {
            var displayInfo = _package.MatchingSearchPattern?.DisplayInfoCollection?.FirstOrDefault();
            var wanted = new Dictionary<string, string>
            {
                { "publisher", _intunePackageIsACustomUpdate ? _package.Sdp?.VendorName : _package.MatchingSearchPattern?.Vendor },
                { "informationUrl", displayInfo?.Documentation },
                { "privacyInformationUrl", displayInfo?.Privacy },
            };
            var published = new Dictionary<string, string>
            {
                { "publisher", _publishedApp.publisher },
                { "informationUrl", _publishedApp.informationUrl },
                { "privacyInformationUrl", _publishedApp.privacyInformationUrl },
            };
            var changes = wanted
                .Where(property => !string.IsNullOrEmpty(property.Value) && property.Value != published[property.Key])
                .ToDictionary(property => property.Key, property => property.Value);
            if (changes.Count == 0)
            {
                return;
            }

            _logger?.LogInformation($"Updating {string.Join(", ", changes.Keys)} of {_publishedApp.displayName} in Intune.");
            await _intuneService.UpdateApplicationPropertiesAsync(_publishedApp, changes).ConfigureAwait(false);
        }
    }
}
