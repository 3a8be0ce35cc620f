using AlroRex.ConfigApi.DTOs;
using CalteVan.UIResources;
using System;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel
{
    /// <summary>
    /// The current user's roles on the service (which are granted and through which group), shown
    /// in the information dialog.
    /// </summary>
    public class PermissionsDialogViewModel : InformationDialogViewModelBase<PermissionInfo>
    {
        private readonly PermissionsResponse _response;

        public override string FeatureUsageKey => "Permissions";

        public PermissionsDialogViewModel(PermissionsResponse response) : base(null)
        {
            _response = response ?? new PermissionsResponse();
            WindowTitle = "Permissions";
            ItemType = "Permissions";
            Target = $"{_response.UserName} on {_response.ServerName}";
            OkButtonText = "Close";
            ShowCancelButton = false;
            IsRowSelectable = false;

            Notes.Add($"Signed in as {_response.UserName} ({_response.AuthenticationType}).");
            if (_response.IsLocalAdmin)
            {
                Notes.Add("This account is a local administrator of the service's machine.");
            }

            ColumnConfig.Columns.Add(new Column { Header = "Role", DataField = nameof(PermissionInfo.FriendlyName), StartingWidth = 200 });
            ColumnConfig.Columns.Add(new Column { Header = "Status", DataField = nameof(PermissionInfo.GrantedDisplay), StartingWidth = 110 });
            ColumnConfig.Columns.Add(new Column { Header = "Through group", DataField = nameof(PermissionInfo.GroupName), StartingWidth = 180 });
            ColumnConfig.Columns.Add(new Column { Header = "Description", DataField = nameof(PermissionInfo.Description), StartingWidth = 300, DataType = ColumnDataType.LongText });
            AutoSizeWidth(700, 1100);

            View.SortDescriptions.Add(new SortDescription(nameof(PermissionInfo.Granted), ListSortDirection.Descending));
            View.SortDescriptions.Add(new SortDescription(nameof(PermissionInfo.FriendlyName), ListSortDirection.Ascending));
        }

        public override Task LoadAsync()
        {
            Items.Clear();
            foreach (PermissionInfo permission in _response.Permissions ?? Enumerable.Empty<PermissionInfo>())
            {
                Items.Add(permission);
            }

            return Task.CompletedTask;
        }

        protected override bool ItemFilterCheck(PermissionInfo item)
        {
            return string.IsNullOrWhiteSpace(Filter)
                || (item.FriendlyName ?? item.Role ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0
                || (item.GroupName ?? string.Empty).IndexOf(Filter, StringComparison.OrdinalIgnoreCase) >= 0;
        }
    }
}
