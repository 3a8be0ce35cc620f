/*
 * Shows a picker dialog of distribution points, where each row's selection is preset from a
 * case-insensitive set of server names. The constructor stores both inputs and sets the dialog
 * text, allowed actions, columns and a sort by server name. LoadAsync later builds the rows from
 * the stored list inside the base class's loading wrapper. ItemFilterCheck then narrows the
 * visible rows by the filter text.
 */
using TordeNia.ConfigMgr;
using CalteVan.UIResources;
using CalteVan.Wrapper.ConfigMgr;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel.ConfigMgr
{
    public class SmsDistributionPointViewModel : PickerDialogViewModelBase<SmsSystemResourceWrapper>
    {
        private readonly List<DistributionPointInfo> _allDps;
        private readonly HashSet<string> _preSelected;

        public override string FeatureUsageKey => "ConfigMgrDistributionPoint";

        public SmsDistributionPointViewModel(IEnumerable<DistributionPointInfo> allDistributionPoints, IEnumerable<string> preSelectedServerNames) : base(null)
        {
            // A null input becomes an empty list, so LoadAsync shows no rows instead of failing;
            // ToList also takes a snapshot of the sequence as it is now.
            _allDps = allDistributionPoints?.ToList() ?? new List<DistributionPointInfo>();
            // Matching ignores case, so a preselected "DP01" checks the row for server "dp01"; a
            // null input preselects nothing.
            _preSelected = new HashSet<string>(preSelectedServerNames ?? Enumerable.Empty<string>(), StringComparer.OrdinalIgnoreCase);

            ItemType = "Distribution Points";
            Target = "Preferred Content Restore";
            WindowTitle = "Select Distribution Points";
            Documentation = "https://docs.example/ui-doc-preferred-distribution-points";
            CanRefresh = true;
            CanSelectNone = true;
            CanAdd = false;
            CanRemove = false;
            CanEnforce = false;
            CanReset = false;

            Notes.Add("Select the preferred distribution points used to restore missing ConfigMgr application content.");
            Notes.Add("If none are selected, the first available distribution point for the package will be used.");
            Notes.Add("Selections are remembered for the current session only.");

            ColumnConfig.LastColumnFillsSpace = false;
            ColumnConfig.Columns.Add(new Column { Header = "Server Name", DataField = "ServerName", StartingWidth = 220 });
            ColumnConfig.Columns.Add(new Column { Header = "Site Code", DataField = "SiteCode", StartingWidth = 100 });
            ColumnConfig.Columns.Add(new Column { Header = "SSL State", DataField = "SslEnabled", DataType = ColumnDataType.Boolean });
            FitWidthToColumns(70);

            // Rows start ordered by server name, ascending.
            View.SortDescriptions.Add(new SortDescription("ServerName", ListSortDirection.Ascending));
        }

        protected override bool ItemFilterCheck(SmsSystemResourceWrapper item)
        {
            // An empty or whitespace-only filter shows every row.
            if (string.IsNullOrWhiteSpace(Filter))
                return true;

            // Both sides are lowercased, so this is a case-insensitive substring match on server
            // name or site code; for example, "p01" matches the server "DP01" and the site code
            // "P01".
            var filter = Filter.ToLower();
            return (!string.IsNullOrWhiteSpace(item.ServerName) && item.ServerName.ToLower().Contains(filter))
                || (!string.IsNullOrWhiteSpace(item.SiteCode) && item.SiteCode.ToLower().Contains(filter));
        }

        public override async Task LoadAsync()
        {
            await ExecuteWithLoadingAsync(async () =>
            {
                // Clearing first means a refresh reloads the same stored list without duplicating
                // rows.
                Items.Clear();
                foreach (var dp in _allDps)
                {
                    // Rows whose server name was preselected start checked; the rest start
                    // unchecked.
                    var wrapper = new SmsSystemResourceWrapper(dp)
                    {
                        IsSelected = _preSelected.Contains(dp.ServerName)
                    };
                    Items.Add(wrapper);
                }
            }, "while loading Distribution Points");
        }
    }
}
