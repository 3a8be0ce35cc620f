/*
 * Backs a single-choice picker dialog that lists ConfigMgr device collections with ID, name and
 * member count columns. The constructor sets the dialog text and columns. LoadAsync fills Items
 * from either the SQL repository or the ConfigMgr service, then preselects the entry whose ID
 * matches CurrentCollectionId. Filter text narrows the rows through ItemFilterCheck, and
 * SelectedDeviceCollection reports the first selected row. If the query fails, the dialog ends
 * with a false result.
 */
using velveren.Logger.Extensions;
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services.Interfaces;
using CalteVan.UIResources;
using CalteVan.Wrapper;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel
{
    public class ConfigMgrCollectionViewModel : PickerDialogViewModelBase<ConfigMgrCollectionWrapper>
    {
        private readonly IConfigMgrService _configMgrService;
        private readonly ConfigMgrSqlDbRepository _sqlDbRepository;
        /// <summary>
        /// Chooses the data source in LoadAsync: true queries the SQL database repository, false
        /// queries the ConfigMgr service.
        /// </summary>
        private readonly bool _interactiveScan;

        public override string FeatureUsageKey => "ConfigMgrCollection";

        public ConfigMgrCollectionViewModel(IConfigMgrService configMgrService, ConfigMgrSqlDbRepository sqlDbRepository, bool interactiveScan, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _configMgrService = configMgrService;
            _sqlDbRepository = sqlDbRepository;
            _interactiveScan = interactiveScan;

            WindowTitle = "Device Collection Selector";
            ItemType = "Device Collection";
            Target = "query filtering";
            MaxSelectionCount = 1;

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Collection ID",
                DataField = "CollectionID",
                StartingWidth = 120
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Collection Name",
                DataField = "CollectionName",
                StartingWidth = 300
            });

            ColumnConfig.Columns.Add(new Column
            {
                Header = "Member Count",
                DataField = "MemberCount",
                DataType = ColumnDataType.Integer
            });

            AutoSizeWidth(500, 1200);
        }

        /// <summary>
        /// Should be set before LoadAsync runs, because preselection happens inside the load; the
        /// match is case-insensitive, so "abc01" selects a row whose ID is "ABC01".
        /// </summary>
        public string CurrentCollectionId { get; set; }

        /// <summary>
        /// Returns null when no row is selected.
        /// </summary>
        public ConfigMgrCollectionWrapper SelectedDeviceCollection => Items.FirstOrDefault(i => i.IsSelected);

        protected override bool ItemFilterCheck(ConfigMgrCollectionWrapper item)
        {
            // An empty or whitespace-only filter shows every row.
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            // Both sides are lowercased so matching ignores case: filter "Lab" matches the name
            // "Test Lab Devices"; a null ID or name is skipped instead of throwing.
            var lowerCaseFilter = Filter.ToLower();
            return (item.CollectionID != null && item.CollectionID.ToLower().Contains(lowerCaseFilter)) ||
                   (item.CollectionName != null && item.CollectionName.ToLower().Contains(lowerCaseFilter));
        }

        public override async Task LoadAsync()
        {
            _uiLogger?.LogDebug($"Querying ConfigMgr for device collections... Using {(_interactiveScan ? "SQL DB" : "Service")} for the query");
            bool success = await ExecuteConfigApiCallAsync(async () =>
            {
                var collections = _interactiveScan ? await _sqlDbRepository.GetDeviceCollections("") : await _configMgrService.GetConfigMgrDeviceCollectionsAsync("");
                foreach (var collection in collections)
                {
                    Items.Add(new ConfigMgrCollectionWrapper(collection));
                }

                // Preselection runs after every collection has been added, so the lookup sees the
                // full list; an ID with no match leaves nothing selected.
                if (!string.IsNullOrWhiteSpace(CurrentCollectionId))
                {
                    var current = Items.FirstOrDefault(i => string.Equals(i.CollectionID, CurrentCollectionId, System.StringComparison.OrdinalIgnoreCase));
                    if (current != null)
                    {
                        current.IsSelected = true;
                    }
                }
            }, "querying for ConfigMgr device collections", "ConfigMgr query failed");

            // A false result from ExecuteConfigApiCallAsync means the query failed; the dialog
            // then ends with a negative result instead of showing an empty list.
            if (!success)
            {
                DialogResult = false;
            }
        }
    }
}
