/*
 * Backs a picker dialog for choosing ConfigMgr distribution point groups for a target, sorted by
 * name and filterable by name or description. LoadAsync runs the group query through
 * ExecuteConfigApiCallAsync, which fills Items with wrapped groups and then marks the IDs passed
 * to the constructor as selected. An empty incoming list leaves nothing selected, and selecting
 * none is allowed. The columns show name, description and member count, plus an Id column that
 * starts collapsed.
 */
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Factories;
using AlroRex.Services.Interfaces;
using TordeNia.ConfigMgr;
using CalteVan.UIResources;
using CalteVan.Wrapper;

namespace CalteVan.ViewModel
{
    public class SmsDistributionPointGroupViewModel : PickerDialogViewModelBase<SmsDistributionPointGroupWrapper>
    {
        /// <summary>
        /// Group IDs passed in by the caller; this must not be null, because loading calls Any on
        /// it.
        /// </summary>
        private readonly ICollection<string> _selectedItems;
        private readonly IConfigMgrService _configMgrService;

        public override string FeatureUsageKey => "ConfigMgrDistributionPointGroup";

        public SmsDistributionPointGroupViewModel(IConfigMgrService configMgrService, string target, List<string> selectedDpGroups)
            : base(null)
        {
            _configMgrService = configMgrService;
            ItemType = "DP Groups";
            Target = target;
            WindowTitle = "Select Distribution Point Groups";
            Documentation = "https://docs.example/ui-doc-configmgr-select-dp-groups";

            CanRefresh = true;
            // Allowing an empty selection fits the load, which applies no default when the caller
            // passes no IDs.
            CanSelectNone = true;
            CanAdd = false;
            CanRemove = false;
            CanReset = false;
            CanEnforce = false;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Name",
                DataField = "Name"
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Description",
                DataField = "Description",
                DataType = ColumnDataType.LongText
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Member Count",
                DataField = "MemberCount",
                DataType = ColumnDataType.Integer
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Id",
                Visibility = System.Windows.Visibility.Collapsed,
                DataField = "Id",
                DataType = ColumnDataType.Integer
            });

            AutoSizeWidth(600, 900);
            // Rows start sorted by group name in ascending order.
            View.SortDescriptions.Add(new SortDescription(nameof(SmsDistributionPointGroupWrapper.Name), ListSortDirection.Ascending));
            _selectedItems = selectedDpGroups;
        }

        protected override bool ItemFilterCheck(SmsDistributionPointGroupWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            var lowerCaseFilter = Filter.ToLower();
            // Case-insensitive substring match: filter "east" matches a group named "EastCoast
            // DPs"; a blank name or description never matches.
            return (!string.IsNullOrWhiteSpace(item.Name) && item.Name.ToLower().Contains(lowerCaseFilter)) ||
                   (!string.IsNullOrWhiteSpace(item.Description) && item.Description.ToLower().Contains(lowerCaseFilter));
        }

        public override async Task LoadAsync()
        {
            // The loader is passed as a delegate so ExecuteConfigApiCallAsync wraps the whole
            // load, including wrapping and selection, with its failure handling.
            await ExecuteConfigApiCallAsync(LoadSmsDistributionPointGroupsAsync, "loading distribution point groups", "Operation Failed");
        }

        private async Task LoadSmsDistributionPointGroupsAsync()
        {
            try
            {
                // Clearing first keeps a reload from duplicating rows.
                Items.Clear();
                var groups = await _configMgrService.GetSmsDistributionPointGroupsAsync();
                foreach (var group in groups)
                {
                    var wrappedGroup = new SmsDistributionPointGroupWrapper(group);
                    Items.Add(wrappedGroup);
                }
                // Selection is applied only after every group has been added, so each requested ID
                // can find its row.
                if (_selectedItems.Any())
                {
                    SetSelectedItemIds(_selectedItems);
                }
            }
            finally
            {
                // The finally block resets IsLoading whether the query succeeds or throws.
                IsLoading = false;
            }
        }
    }
}
