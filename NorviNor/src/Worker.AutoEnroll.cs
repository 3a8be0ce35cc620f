using System;
using System.Collections.Generic;
using System.Linq;
using Microsoft.Extensions.DependencyInjection;
using AlroRex.Events;
using AlroRex.Notifications;
using AlroRex.Services.Interfaces;
using TordeNia;
using NorviNor.My.Resources;
using NorviNor.Publishing;
using velveren.Logger.Extensions;
using static PelbeFen.Enums;

namespace NorviNor
{
    public partial class Worker
    {
        /// <summary>
        /// Before the run publishes, scans ConfigMgr for the supported products and enables the newly
        /// detected ones: as an update or an application when installed on at least the threshold's
        /// devices; an update found on fewer devices as metadata only when that option is on.
        /// </summary>
        private void AutoEnrollFromConfigMgrScan(SyncScope scope, IPackageService packageService, Notificator notifier)
        {
            if (!SyncRunScopePolicy.ShouldRunSccmAutoEnrollment(scope) || packageService == null
                || !(Settings.AutoEnrollUpdatesBasedOnSCCM || Settings.AutoEnrollApplicationsBasedOnSCCM))
            {
                return;
            }

            try
            {
                var updates = Settings.AutoEnrollUpdatesBasedOnSCCM
                    ? AutoEnroll(ProductType.WsusUpdate, Settings.UpdatableApplications, Settings.AutoEnrollUpdatesThreshold, Settings.AutoEnrollUnderThresholdAsMetadataOnly, TaskKind.AutoEnrolledUpdate, packageService, notifier)
                    : new List<Guid>();
                var applications = Settings.AutoEnrollApplicationsBasedOnSCCM
                    ? AutoEnroll(ProductType.ConfigMgrApp, Settings.InstallableApplications, Settings.AutoEnrollApplicationsThreshold, false, TaskKind.AutoEnrolledConfigMgrApplication, packageService, notifier)
                    : new List<Guid>();
                if (updates.Count > 0)
                {
                    SyncHub?.NotifyProductsAutoEnrolled(new ProductsAutoEnrolledEvent(ProductType.WsusUpdate, updates));
                }

                if (applications.Count > 0)
                {
                    SyncHub?.NotifyProductsAutoEnrolled(new ProductsAutoEnrolledEvent(ProductType.ConfigMgrApp, applications));
                }
            }
            catch (Exception ex)
            {
                _logger?.LogException("while auto-enabling the products detected by ConfigMgr", ex);
            }
        }

        /// <summary>Enables the detected products of one type in its list, saves the settings and returns their ids.</summary>
        private List<Guid> AutoEnroll(ProductType productType, List<SearchPattern> enabled, int threshold, bool underThresholdAsMetadata, TaskKind kind, IPackageService packageService, Notificator notifier)
        {
            var products = packageService.GetSupportedProducts(productType).SelectMany(vendor => vendor.Products.Select(product => (product, app: new ManagedApp(product, vendor.Name)))).ToList();
            var found = _services.GetRequiredService<IConfigMgrService>().SearchManagedApplicationsInConfigMgr(products.Select(entry => entry.app)).GetAwaiter().GetResult();
            var enrolled = new List<Guid>();
            using (_settingsLockSlimProvider.EnterWriteLock(nameof(AutoEnroll)))
            {
                foreach (var app in found.Where(app => app.Count > 0 && app.ProductId.HasValue))
                {
                    bool asMetadata = app.Count < threshold;
                    if (asMetadata && !underThresholdAsMetadata)
                    {
                        continue;
                    }

                    var candidate = new SearchPattern(products.First(entry => entry.product.ProductId == app.ProductId).product);
                    candidate.MetaData |= asMetadata;
                    var decision = SynchronizationHelper.DecideAutoEnrollment(enabled, candidate, asMetadata, out SearchPattern existingMatch);
                    if (decision == SynchronizationHelper.AutoEnrollDecision.Skip)
                    {
                        continue;
                    }

                    if (decision == SynchronizationHelper.AutoEnrollDecision.AddNew)
                    {
                        enabled.Add(candidate);
                    }
                    else
                    {
                        existingMatch.MetaData = false;
                    }

                    _logger?.LogInformation($"{(asMetadata ? Resources.Info_AutoEnrollingProductAsMetadata : Resources.Info_AutoEnrollingProduct)} {candidate.Vendor} - {candidate.Product} ({app.Count} devices)");
                    notifier.AddNotification(new Notification(kind) { Vendor = candidate.Vendor, Product = candidate.Product, Status = PublishingResult.Success });
                    enrolled.Add(app.ProductId.Value);
                }

                if (enrolled.Count > 0)
                {
                    _coreSettingsService.SaveCoreSettings(Settings);
                }
            }

            return enrolled;
        }
    }
}
