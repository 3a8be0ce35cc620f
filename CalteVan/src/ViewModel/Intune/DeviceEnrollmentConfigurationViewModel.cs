using AlroRex.ConfigApi.Client.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper.Intune;
using TordeNia.Intune;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Net;
using System.Threading.Tasks;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// Picks the tenant's Enrollment Status Pages (ESP) that a product's app is added to; the
    /// caller reads the picked ids with GetSelectedItemIds.
    /// </summary>
    public class DeviceEnrollmentConfigurationViewModel : PickerDialogViewModelBase<DeviceEnrollmentConfigurationWrapper>
    {
        private readonly Tenant _tenant;
        private readonly IIntuneClient _intuneClient;
        private readonly List<string> _selectedEspIds;

        public override string FeatureUsageKey => "IntuneEnrollmentStatusPages";

        public DeviceEnrollmentConfigurationViewModel(Tenant tenant, WebProxy proxy, IIntuneClient intuneClient, string target, List<string> selectedEspIds, bool isBulk = false)
            : base(null)
        {
            _tenant = tenant ?? throw new ArgumentNullException(nameof(tenant));
            _intuneClient = intuneClient ?? throw new ArgumentNullException(nameof(intuneClient));
            _selectedEspIds = selectedEspIds ?? new List<string>();
            IsBulk = isBulk;
            WindowTitle = "Enrollment Status Pages";
            ItemType = "Enrollment Status Pages";
            Target = target;
            CanRefresh = true;
            CanSelectNone = true;

            ColumnConfig.Columns.Add(new Column { Header = "Name", DataField = nameof(DeviceEnrollmentConfigurationWrapper.displayName), StartingWidth = 250 });
            ColumnConfig.Columns.Add(new Column { Header = "Description", DataField = nameof(DeviceEnrollmentConfigurationWrapper.description), DataType = ColumnDataType.LongText });
            ColumnConfig.Columns.Add(new Column { Header = "Apps", DataField = nameof(DeviceEnrollmentConfigurationWrapper.AppCount), DataType = ColumnDataType.Integer, StartingWidth = 70 });
            FitWidthToColumns(70);
            View.SortDescriptions.Add(new SortDescription(nameof(DeviceEnrollmentConfigurationWrapper.displayName), ListSortDirection.Ascending));
        }

        /// <summary>Whether the pages are picked for several products at once.</summary>
        public bool IsBulk { get; }

        public override Task LoadAsync() => LoadProfilesAsync(false);

        public override Task RefreshAsync() => LoadProfilesAsync(true);

        protected override bool ItemFilterCheck(DeviceEnrollmentConfigurationWrapper item)
        {
            return string.IsNullOrWhiteSpace(Filter)
                || (item.displayName ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0
                || (item.description ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }

        private async Task LoadProfilesAsync(bool refresh)
        {
            IsLoading = true;
            try
            {
                List<DeviceEnrollmentConfiguration> profiles = await ExecuteConfigApiCallAsync(
                    () => _intuneClient.GetEspProfiles(_tenant.Id, refresh), "loading the Enrollment Status Pages", "Load Failed").ConfigureAwait(true);
                if (profiles == null)
                {
                    return;
                }

                Items.Clear();
                foreach (DeviceEnrollmentConfiguration profile in profiles)
                {
                    Items.Add(new DeviceEnrollmentConfigurationWrapper(profile));
                }

                SetSelectedItemIds(_selectedEspIds);
            }
            finally
            {
                IsLoading = false;
            }
        }
    }
}
