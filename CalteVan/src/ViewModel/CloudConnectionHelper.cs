/*
 * Links the publisher to a cloud customer through one static async method. It reads the site
 * ScopeId, asks the geo service for regions and for the customers per region, and settles on a
 * single customer, either directly or through a selection dialog. It then registers freshly
 * created connection keys with the user service, saves the returned server keys, region URL and
 * migration state through the core settings service, and on success re-reads the connection into
 * the wrapper. Apart from the empty-region and no-customer exits, every path ends by publishing
 * the wrapper's Model, so listeners see either the new connection or a cleared one.
 */
using AlroRex.Cloud.Api.Geo;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Licensing.Interfaces;
using AlroRex.OpenAPIs.Exceptions;
using AlroRex.Services.Interfaces;
using AlroRex.UI.Services;
using VellaRix;
using TordeNia;
using CalteVan.View;
using CalteVan.ViewModel.SaaS;
using CalteVan.Wrapper.SaaS;
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using MessageDialogButton = PelbeFen.Enums.MessageDialogButton;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Drives the whole flow linking the publisher to a cloud tenant: pick customer and region,
    /// register keys, save the returned config.
    /// </summary>
    public class CloudConnectionHelper
    {
        /// <summary>
        /// The token from cancellationTokenSource reaches the two geo lookups and the registration
        /// call, while key creation, the settings save and the connection re-read run without it.
        /// </summary>
        public static async Task Connect(IMessageDialogService msd, PublisherConnectionWrapper PublisherCloudConfig, CancellationTokenSource cancellationTokenSource, IConfigMgrService configMgrService, 
            ICoreSettingsService coreSettingsService, IVelverenGeoService velverenGeoService, IFeatureManager featureManager, IVelverenUserAuthSettingsService velverenSettingsService, 
            IVelverenUserAuthUsersService velverenUsersService, ICloudConnectionApiClient cloudConnectionApiClient, IEventAggregator eventAggregator)
        {
            // A missing ScopeId only warns; the connection still goes ahead with migration off.
            var scopeId = configMgrService.GetSiteScopeId();

            // Null, empty and whitespace-only values all count as missing, and the same test later
            // feeds migrationEligible, while the raw value is still passed to the registration
            // call.
            if (string.IsNullOrWhiteSpace(scopeId))
            {
                // The dialog's result is discarded because an OK-only dialog offers no choice that
                // could change the flow.
                _ = msd.ShowError("Unable to find the ConfigMgr site ScopeId. Migration will not be enabled on connection.", "Cloud Connection Warning", MessageDialogButton.OK);
            }

            // Covers the geo lookups, the customer dialog and the single-customer lookup; failures
            // from the migration check onward are caught by the inner try and never reach the
            // outer catch.
            try
            {
                Logger.Write(@"Creating a Publisher connection to the RallaTix Cloud");

                // ConfigureAwait(true) resumes on the captured context, so when Connect runs on
                // the UI thread the selection window below is also created there.
                var allAvailableRegions = await velverenGeoService.GetAvailableRegionsAsync(cancellationTokenSource.Token).ConfigureAwait(true);
                // An empty region list skips straight to the warning at the end, with nothing
                // cleared or published.
                if (allAvailableRegions.Any())
                {
                    var customersPerRegions = await velverenGeoService.CheckUserWithAccessPerRegionAsync(cancellationTokenSource.Token).ConfigureAwait(true);
                    // Customers in regions that are not in the available list are dropped, so an
                    // available region is guaranteed to match below.
                    var availableCustomers = customersPerRegions
                        .Where(u => allAvailableRegions.Select(r => r.Id).Contains(u.RegionId))
                        .SelectMany(cu => cu.Customers)
                        .ToList();

                    // customerRegionId is assigned only in the two branches that continue, and the
                    // third one returns, which lets it be read at the region lookup below.
                    var customerId = string.Empty;
                    Guid customerRegionId;
                    // Several customers need the user to choose; cancelling clears the connection
                    // and throws, which the outer catch turns into an error dialog.
                    if (availableCustomers.Count > 1)
                    {
                        // Disposed when this if block ends, after the selected customer's id and
                        // region have been copied out.
                        using var companyViewModel = new CompanySelectionViewModel(velverenGeoService);
                        var companyWindow = new MultiSelectListView { DataContext = companyViewModel };

                        // ShowDialog returns a nullable bool, so both false and null take the
                        // cancel path.
                        if (companyWindow.ShowDialog() == true)
                        {
                            customerId = companyViewModel.SelectedCustomer.Id;
                            customerRegionId = companyViewModel.SelectedCustomer.RegionId;
                        }
                        else
                        {
                            // Cleared here and again in the outer catch, which also publishes the
                            // cleared model.
                            PublisherCloudConfig.ClearConnection();
                            // The outer catch logs this exception, while the user only sees its
                            // generic error text.
                            throw new ArgumentNullException("No customer was selected");
                        }
                    }
                    else if (availableCustomers.Count == 1)
                    {
                        // For example, one customer in an available region is taken without
                        // showing any dialog, and its id is kept as a string that is parsed back
                        // to a Guid for registration.
                        customerId = availableCustomers[0].CustomerId.ToString();
                        // Single throws if the same customer id shows up in more than one region;
                        // the outer catch reports that as an error.
                        customerRegionId = customersPerRegions.Single(u => u.Customers.Any(c => c.CustomerId.ToString().Equals(customerId))).RegionId;
                    }
                    else
                    {
                        Logger.Write("A connection was attempted but no customer was found for the user.", Logger.Severity.Warning);
                        _ = msd.ShowError("No customers were found for your account. Please create an account in the Portal first - https://portal.rallatix.com", "Cloud Connection Error", MessageDialogButton.OK);
                        // Returns without clearing the connection or publishing, unlike the
                        // failure paths.
                        return;
                    }

                    // Set before any remote call, so it stays set if registering later fails until
                    // ClearConnection resets it.
                    PublisherCloudConfig.CustomerId = customerId;

                    try
                    {
                        // Migration is requested only when the feature allows it and a ScopeId was
                        // found.
                        var migrationEligible = featureManager.AllowMigration && !string.IsNullOrWhiteSpace(scopeId);
                        // Single throws if no region or several regions carry customerRegionId,
                        // and the generic catch below handles that.
                        var customerRegion = allAvailableRegions.Single(r => r.Id == customerRegionId);

                        // From here on ConfigureAwait(false) lets the remaining steps resume on
                        // any thread, not necessarily the caller's; the returned Id, version,
                        // license and public key are all passed into registration.
                        var cloudConnectionDto = await cloudConnectionApiClient.CreatePublisherConnectionKeysAsync().ConfigureAwait(false);

                        // The region URL is published before registering, presumably so later
                        // calls go to the customer's region.
                        eventAggregator.Publish(new CloudConfigUpdatedEvent(new CloudConfigDto { RegionUrl = customerRegion.Urls }));

                        // Guid.Parse throws FormatException for a non-GUID customerId, which the
                        // generic catch below handles.
                        var connectionResponseModel = await velverenUsersService.CreatePublisherConnectionAsync(Guid.Parse(customerId), PublisherCloudConfig.CloudConnectionName, cloudConnectionDto.Id,
                            scopeId, cloudConnectionDto.PublisherVersion, cloudConnectionDto.LicenseId, cloudConnectionDto.PublicKey, migrationEligible, cancellationTokenSource.Token).ConfigureAwait(false);

                        // The server may refuse migration if another connection already has it;
                        // this is reported but the connection is still kept.
                        if (migrationEligible && !connectionResponseModel.MigrationEnabled)
                        {
                            _ = msd.Show($"MigrationEnabled was requested for connection {cloudConnectionDto.Id}, but denied because another connection already has it enabled.", "Migration Warning", MessageDialogButton.OK);
                        }

                        // Stores the server's public keys rather than the locally created one,
                        // along with the migration state the server actually granted.
                        var cloudConfigDto = new CloudConfigDto
                        {
                            CustomerId = Guid.Parse(customerId),
                            ConnectionName = PublisherCloudConfig.CloudConnectionName,
                            PublicKey1 = connectionResponseModel.PrimaryServerPublicKey,
                            PublicKey2 = connectionResponseModel.SecondaryServerPublicKey,
                            RegionUrl = customerRegion.Urls,
                            MigrationStatus = connectionResponseModel.MigrationEnabled
                        };

                        // Returns a success flag instead of throwing, so a failed save has to be
                        // turned into an exception by hand.
                        var updatedConfig = coreSettingsService.UpdateCloudConfig(cloudConfigDto);
                        // The connection is re-read and applied only when the settings save
                        // reports success.
                        if (updatedConfig)
                        {
                            // Read back only after the save, so the wrapper reflects the
                            // connection as the API now reports it.
                            var publisherConnection = await cloudConnectionApiClient.GetConnectionAsync().ConfigureAwait(false);
                            PublisherCloudConfig.UpdateConnection(publisherConnection);
                        }
                        else
                        {
                            // Caught by the generic catch below, which clears the connection and
                            // publishes, just as for an API failure.
                            throw new InvalidOperationException("The cloud connection settings could not be saved");
                        }

                        Logger.Write(@"Publisher connection to the RallaTix Cloud has been created");
                        //Publish my changes
                        eventAggregator.Publish(PublisherCloudConfig.Model);
                    }
                    catch (ApiException apiEx) when (apiEx.StatusCode == 400)
                    {
                        // A 400 status is shown to the user as an already existing connection for
                        // this customer.
                        Logger.WriteException("while creating a publisher connection", apiEx);
                        _ = msd.ShowError("A Publisher connection for this customer already exists. Please delete the connection from the portal or select another customer.", "Cloud Connection Error", MessageDialogButton.OK);
                        PublisherCloudConfig.ClearConnection();
                        //Publish my changes
                        eventAggregator.Publish(PublisherCloudConfig.Model);
                    }
                    catch (ApiException apiEx) when (apiEx.StatusCode == 403)
                    {
                        // The same text is used for the log entry and for the dialog message.
                        var ex = "while creating a publisher connection. The user does not have permissions to perform the operation.";
                        Logger.WriteException(ex, apiEx);
                        Logger.Write(@"Please ensure you have the correct permissions to create a publisher connection.", Logger.Severity.Warning);
                        _ = msd.ShowError("An error occurred " + ex + " Please check the RallaTix.log for more information.", "Cloud Connection Error", MessageDialogButton.OK);
                        PublisherCloudConfig.ClearConnection();
                        //Publish my changes
                        eventAggregator.Publish(PublisherCloudConfig.Model);
                    }
                    catch (ApiException apiEx)
                    {
                        // Catch clauses are tried in order, so the status-filtered ones above take
                        // 400 and 403 first, and every other status lands here.
                        Logger.WriteException("while creating a publisher connection", apiEx);
                        _ = msd.ShowError("An error occurred while creating a publisher connection. Please check the RallaTix.log for more information.", "Cloud Connection Error", MessageDialogButton.OK);
                        PublisherCloudConfig.ClearConnection();
                        //Publish my changes
                        eventAggregator.Publish(PublisherCloudConfig.Model);
                    }
                    catch (Exception ex)
                    {
                        // Catches everything else raised after the customer was chosen, including
                        // the Single and Guid.Parse failures and the failed settings save.
                        Logger.WriteException("while creating a publisher connection with name " + PublisherCloudConfig.CloudConnectionName, ex);
                        _ = msd.ShowError("An error occurred while creating a publisher connection with name " + PublisherCloudConfig.CloudConnectionName + ". Please check the RallaTix.log for more information.", "Cloud Connection Error", MessageDialogButton.OK);
                        PublisherCloudConfig.ClearConnection();
                        //Publish my changes
                        eventAggregator.Publish(PublisherCloudConfig.Model);
                    }
                }
                else
                {
                    // Reached only when no regions are available at all; no customer has been
                    // chosen, so nothing is cleared.
                    Logger.Write("Unable to identify an available region. Please confirm the credentials used have access to a company in the portal.", Logger.Severity.Warning);
                    _ = msd.ShowError("Unable to identify an available region. Please confirm the credentials used have access to a company in the portal.", "Cloud Connection Error", MessageDialogButton.OK);
                }
            }
            catch (Exception ex)
            {
                // Only errors from before the inner try arrive here, such as geo lookup failures,
                // a cancelled dialog or a failed single-customer lookup.
                Logger.WriteException("while gathering customer information based on login credentials", ex);
                _ = msd.ShowError("An error occurred while creating a publisher connection. Please check the RallaTix.log for more information.", "Cloud Connection Error", MessageDialogButton.OK);
                PublisherCloudConfig.ClearConnection();
                //Publish my changes
                eventAggregator.Publish(PublisherCloudConfig.Model);
            }
        }
    }
}
