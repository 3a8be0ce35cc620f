/*
 * Backs a picker dialog for choosing an Intune tenant's role scope tags, sorted by display name
 * and filterable by name or description. Load and refresh both run LoadInternalAsync inside a
 * loading wrapper; a refresh passes true to the client call. After the tags are listed, the IDs
 * given to the constructor are marked as selected, or a fixed default ID if that list is empty.
 * Only the refresh action is enabled.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

using CalteVan.UIResources;

using AlroRex.ConfigApi.Client.Interfaces;
using TordeNia.Intune;
using CalteVan.Wrapper.Intune;

namespace CalteVan.ViewModel
{
    public class IntuneScopeViewModel : PickerDialogViewModelBase<RoleScopeTagWrapper>
    {
        private readonly IIntuneClient _intuneClient;
        /// <summary>
        /// IDs supplied by the caller; they are applied again after every load and refresh.
        /// </summary>
        private readonly ICollection<string> _selectedItems;
        private readonly Tenant _tenant;
        public override string FeatureUsageKey => "IntuneScopeTags";

        /// <summary>
        /// The base class receives a null logger factory. selectedSecurityScopes must not be null,
        /// because LoadInternalAsync calls Any on it.
        /// </summary>
        public IntuneScopeViewModel(TordeNia.Intune.Tenant tenant, IIntuneClient intuneClient, string target, List<string> selectedSecurityScopes) : base(null)
        {
            _intuneClient = intuneClient;
            _tenant = tenant;
            ItemType = "scope tags";
            Target = target;
            WindowTitle = "Select Scope Tags";
            Documentation = "https://docs.example/ui-doc-manage-role-scope-tag";

            CanRefresh = true;
            CanAdd = false;
            CanRemove = false;
            CanReset = false;
            CanEnforce = false;
            CanSelectNone = false;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Scope",
                DataField = "displayName"
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Description",
                DataField = "description",
                DataType = ColumnDataType.LongText
            });

            AutoSizeWidth(500, 800);
            // Using nameof ties the sort key to the wrapper property, so renaming that property
            // keeps the sort working.
            View.SortDescriptions.Add(new SortDescription(nameof(RoleScopeTagWrapper.displayName), ListSortDirection.Ascending));
            _selectedItems = selectedSecurityScopes;
        }

        protected override bool ItemFilterCheck(RoleScopeTagWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            var lowerCaseFilter = Filter.ToLower();
            // Case-insensitive substring match on name or description; blank fields never match,
            // so a tag with no description is shown only if its name contains the filter.
            return (!string.IsNullOrWhiteSpace(item.displayName) && item.displayName.ToLower().Contains(lowerCaseFilter)) ||
                   (!string.IsNullOrWhiteSpace(item.description) && item.description.ToLower().Contains(lowerCaseFilter));
        }

        public override async Task LoadAsync()
        {
            await ExecuteWithLoadingAsync(() => LoadInternalAsync(), "performing operation");
        }

        public override async Task RefreshAsync()
        {
            await ExecuteWithLoadingAsync(() => LoadInternalAsync(true), "performing operation");
        }

        private async Task LoadInternalAsync(bool refresh = false)
        {
            // Clearing first makes a refresh replace the list instead of duplicating it.
            Items.Clear();
            var scopes = await ExecuteConfigApiCallAsync(() => _intuneClient.GetRoleScopeTags(_tenant.Id, refresh), "loading role scope tags", "Load Scope Tags Failed");
            // A null result leaves the list empty and skips selection altogether.
            if (scopes != null)
            {
                foreach (var scope in scopes)
                {
                    var wrappedScope = new RoleScopeTagWrapper(scope);
                    Items.Add(wrappedScope);
                }

                if (_selectedItems.Any())
                {
                    SetSelectedItemIds(_selectedItems);
                }
                else
                {
                    // With no incoming selection, the tag whose ID is "0" is preselected as the
                    // default.
                    SetSelectedItemIds(new List<string> { "0" });
                }
            }
        }
    }
}
