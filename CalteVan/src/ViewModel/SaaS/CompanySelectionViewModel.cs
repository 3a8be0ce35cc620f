/*
 * Shows the user's customers in a picker dialog where exactly one must be chosen, filled from the
 * geo service's region list and per-region access data. The constructor sets up the base picker
 * with a single required selection, five columns (Id and RegionId hidden) and sorting by name.
 * LoadAsync joins the access data with the known regions and wraps each customer with its region
 * name and id. ItemFilterCheck matches the filter text against those same five fields, and
 * SelectedCustomer reads the first item marked selected.
 */
#region

using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper.SaaS;

#endregion

namespace CalteVan.ViewModel.SaaS;

/// <summary>
///     Representation of the list of customers of user.
/// </summary>
public class CompanySelectionViewModel : PickerDialogViewModelBase<CustomerModelWrapper>
{
    #region Fields

    ///     Service reference to extract geo information.
    private readonly IVelverenGeoService _velverenGeoService;

    #endregion

    #region Constructors

    /// <param name="velverenGeoService">Service reference to extract geo information.</param>
    ///     <inheritdoc cref="PickerDialogViewModelBase{WrapperType}.PickerDialogViewModelBase"/>
    public CompanySelectionViewModel(IVelverenGeoService velverenGeoService) : base(null)
    {
        // A missing service fails at construction rather than later inside LoadAsync.
        _velverenGeoService = velverenGeoService ?? throw new ArgumentNullException(nameof(velverenGeoService));
        WindowTitle = "Select Customer";
        ItemType = "a customer";
        Target = "cloud connection";
        Documentation = "https://vendor.example/ui-doc-cloud-publisher-company-selection";

        // Capping the selection at one keeps SelectedCustomer, which takes the first selected
        // item, unambiguous.
        MaxSelectionCount = 1;
        CanSelectNone = false;

        #region Columns

        // Id is collapsed from view, yet ItemFilterCheck still searches it, so typing a customer
        // id narrows the list.
        ColumnConfig.Columns.Add(new Column
        {
            Header = "CustomerId",
            DataField = "Id",
            Visibility = Visibility.Collapsed
        });

        ColumnConfig.Columns.Add(new Column
        {
            Header = "Name",
            DataField = "Name"
        });

        ColumnConfig.Columns.Add(new Column
        {
            Header = "Country",
            DataField = "Country",
            StartingWidth = 100
        });

        ColumnConfig.Columns.Add(new Column
        {
            Header = "Region",
            DataField = "RegionName"
        });
        
        // RegionId is hidden too, but it is searched by the filter the same way as Id.
        ColumnConfig.Columns.Add(new Column
        {
            Header = "RegionId",
            DataField = "RegionId",
            Visibility = Visibility.Collapsed
        });

        #endregion

        // Sorting on the view orders rows by name regardless of the order in which LoadAsync adds
        // them.
        View.SortDescriptions.Add(new SortDescription("Name", ListSortDirection.Ascending));
    }

    #endregion

    #region Properties

    /// <summary>
    ///     Entire customer wrapper object that is selected by user.
    /// </summary>
    public CustomerModelWrapper SelectedCustomer => Items.FirstOrDefault(i => i.IsSelected);

    public override string FeatureUsageKey => "CompanySelection";
    #endregion

    #region Methods

    /// <summary>
    ///     <inheritdoc cref="PickerDialogViewModelBase{WrapperType}.ItemFilterCheck" />
    /// </summary>
    /// <param name="item">Customer wrapper object.</param>
    /// <returns>True if filtering matches else False.</returns>
    protected override bool ItemFilterCheck(CustomerModelWrapper item)
    {
        //Check if filter should be skipped.
        if (string.IsNullOrWhiteSpace(Filter)) return true;

        //Id
        if (string.IsNullOrWhiteSpace(item.Id.ToString()) || item.Id.ToString().IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0)
        {
            //Name
            if (string.IsNullOrWhiteSpace(item.Name) || item.Name.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0)
            {
                //Country
                if (string.IsNullOrWhiteSpace(item.Country) || item.Country.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0)
                {
                    //RegionName
                    if (string.IsNullOrWhiteSpace(item.RegionName) || item.RegionName.IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0)
                    {
                        //RegionId
                        if (string.IsNullOrWhiteSpace(item.RegionId.ToString()) || item.RegionId.ToString().IndexOf(Filter, StringComparison.OrdinalIgnoreCase) < 0)
                        {
                            // Reached only when none of the five fields contains the filter text;
                            // a blank field never counts as a match.
                            return false;
                        }
                    }
                }
            }
        }

        // Any single hit is enough, e.g. filter "eu" against RegionName "EU-West" matches ignoring
        // case and returns true.
        return true;
    }

    /// <summary>
    ///     <inheritdoc cref="DialogViewModelBase.LoadAsync" />
    /// </summary>
    public override async Task LoadAsync()
    {
        await ExecuteWithLoadingAsync(async () =>
        {
            // Regions are fetched first so each access entry below can be resolved to a region
            // name.
            var allAvailableRegions = await _velverenGeoService.GetAvailableRegionsAsync(_cancellationToken);
            var regionAccessData = await _velverenGeoService.CheckUserWithAccessPerRegionAsync(_cancellationToken);

            foreach (var userAccessModel in regionAccessData)
            {
                // Access entries whose region is not among the available regions are skipped, so
                // their customers never appear.
                if (allAvailableRegions.Any(r => r.Id == userAccessModel.RegionId))
                {
                    // Each access entry adds its own rows, so a customer listed under two regions
                    // shows up twice, once per region.
                    foreach (var customerModel in userAccessModel.Customers)
                    {
                        // If no region is found, RegionName is left null while RegionId is still
                        // set from the access entry.
                        var region = allAvailableRegions.FirstOrDefault(r => r.Id.Equals(userAccessModel.RegionId));
                        Items.Add(new CustomerModelWrapper(customerModel)
                        {
                            RegionName = region?.Name,
                            RegionId = userAccessModel.RegionId
                        });
                    }
                }
            }
        }, "loading list of companies");
    }

    #endregion
}
