/*
 * Shows the members of one directory group in a read-only picker dialog. The member list arrives
 * through the constructor, and LoadAsync turns each entry into an AzureDirectoryObjectWrapper row
 * without any remote call. The constructor also sets the title, the allowed actions, two columns
 * and a sort by name, while ItemFilterCheck narrows rows by display name.
 */
using AlroRex.ConfigApi.Client.Interfaces;
using RallaTix_CsvFactory;
using TordeNia.Intune;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Threading.Tasks;
using System.Windows;

namespace CalteVan.ViewModel.Intune.AssignmentManager
{
    public class IntuneGroupMemberViewModel : PickerDialogViewModelBase<AzureDirectoryObjectWrapper>
    {
        public override string FeatureUsageKey => "IntuneGroupMember";
        private readonly List<AzureDirectoryObject> _groupMembers;

        public IntuneGroupMemberViewModel(string groupName, List<AzureDirectoryObject> groupMembers) : base()
        {
            // A null member list becomes empty so LoadAsync can always iterate it.
            _groupMembers = groupMembers ?? new List<AzureDirectoryObject>();
            ItemType = "Entra group members";
            Target = groupName;
            WindowTitle = "Members of " + groupName;
            CanRefresh = true;
            CanSelectNone = true;
            // Adding, removing, enforcing and resetting are turned off, leaving refresh and
            // clearing the selection.
            CanAdd = false;
            CanRemove = false;
            CanEnforce = false;
            CanReset = false;
            ColumnConfig.LastColumnFillsSpace = false;
            ColumnConfig.Columns.Add(new Column()
            {
                Header = "Name",
                DataField = nameof(AzureDirectoryObjectWrapper.DisplayName),
                StartingWidth = 300,
            });
            // Labelled as a group ID but bound to each member's Id.
            ColumnConfig.Columns.Add(new Column()
            {
                Header = "Group ID",
                DataField = nameof(AzureDirectoryObjectWrapper.Id),
                StartingWidth = 300,
            });
            FitWidthToColumns(70);
            // Rows are sorted by name ascending through the view, whatever the order of the
            // supplied list.
            View.SortDescriptions.Add(new SortDescription(nameof(AzureDirectoryObjectWrapper.DisplayName), ListSortDirection.Ascending));
        }
        protected override bool ItemFilterCheck(AzureDirectoryObjectWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            // Both sides are lower-cased for a case-insensitive contains, and rows with a blank
            // name are hidden whenever a filter is set. Example: Filter "ANN" keeps "Joanna" but
            // not a nameless member.
            var filterLower = Filter.ToLower();
            return !string.IsNullOrWhiteSpace(item.DisplayName) && item.DisplayName.ToLower().Contains(filterLower);
        }

        public override async Task LoadAsync()
        {
            IsLoading = true;
            try
            {
                // Clearing first means repeated loads rebuild the rows rather than duplicating
                // them.
                Items.Clear();

                foreach (var member in _groupMembers)
                {
                    Items.Add(new AzureDirectoryObjectWrapper
                    {
                        DisplayName = member.displayName,
                        Id = member.id
                    });
                }
            }
            finally
            {
                // Reset in finally so IsLoading cannot stay set if building a row throws.
                IsLoading = false;
            }
            // The work is synchronous; awaiting a completed task only satisfies the async
            // signature.
            await Task.CompletedTask;
        }
    }

    public class AzureDirectoryObjectWrapper : ViewModelBase, CalteVan.Wrapper.Interfaces.ISelectable, INotifyPropertyChanged
    {
        /// <summary>
        /// A separate flag from IsSelected; setting one does not change the other.
        /// </summary>
        private bool _isRowSelected = false;
        private string _id = string.Empty;
        private string _displayName = string.Empty;
        private bool _isSelected = false;
        public string Id { get => _id; set => SetProperty(ref _id, value); }
        public string DisplayName { get => _displayName; set => SetProperty(ref _displayName, value); }
        public bool IsRowSelected { get => _isRowSelected; set => SetProperty(ref _isRowSelected, value); }
        public bool IsSelected { get => _isSelected; set => SetProperty(ref _isSelected, value); }
    }
}
