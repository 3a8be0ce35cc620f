/*
 * Provides a single-selection picker dialog of ConfigMgr device collections. The constructor sets
 * the title, labels, three grid columns and a width range on the base picker. LoadAsync fills
 * Items from either the SQL repository or the service, preselects the collection that matches
 * CurrentCollectionId, and sets DialogResult to false if the wrapped call did not succeed.
 * ItemFilterCheck is the per-item test for the text filter, and SelectedDeviceCollection reads
 * back the chosen item.
 */
using AlroRex.Factories;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using TordeNia.ConfigMgr;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace CalteVan.ViewModel
{
    public class ConfigMgrCollectionViewModel : PickerDialogViewModelBase<CalteVan.Wrapper.ConfigMgrCollectionWrapper>
    {
        private readonly IConfigMgrService _configMgrService;

        private readonly ConfigMgrSqlDbRepository _sqlDbRepository;

        /// <summary>
        /// Picks the data source in LoadAsync: true queries the SQL repository, and false queries
        /// the ConfigMgr service.
        /// </summary>
        private readonly bool _interactiveScan;

        public override string FeatureUsageKey => "ConfigMgrCollection";

        /// <summary>
        /// Set this before LoadAsync so the matching row, compared without regard to case, starts
        /// out selected. A null or blank value selects nothing.
        /// </summary>
        public string CurrentCollectionId { get; set; }

        /// <summary>
        /// Returns the first item marked selected, or null when none is.
        /// </summary>
        public CalteVan.Wrapper.ConfigMgrCollectionWrapper SelectedDeviceCollection => Items.FirstOrDefault((CalteVan.Wrapper.ConfigMgrCollectionWrapper i) => i.IsSelected);

        public ConfigMgrCollectionViewModel(IConfigMgrService configMgrService, ConfigMgrSqlDbRepository sqlDbRepository, bool interactiveScan, ILoggerFactory loggerFactory = null)
            : base(loggerFactory)
        {
            _configMgrService = configMgrService;
            _sqlDbRepository = sqlDbRepository;
            _interactiveScan = interactiveScan;
            WindowTitle = "Device Collection Selector";
            ItemType = "Device Collection";
            Target = "query filtering";
            // Limits the picker to one collection at a time.
            MaxSelectionCount = 1;

            ColumnConfig.Columns.Add(new Column { Header = "Collection ID", DataField = "CollectionID", StartingWidth = 120.0 });
            ColumnConfig.Columns.Add(new Column { Header = "Collection Name", DataField = "CollectionName", StartingWidth = 300.0 });
            ColumnConfig.Columns.Add(new Column
            {
                Header = "Member Count",
                DataField = "MemberCount",
                DataType = ColumnDataType.Integer
            });

            AutoSizeWidth(500.0, 1200.0, 50.0);
        }

        /// <summary>
        /// Keeps an item when the filter text appears anywhere in its ID or name, ignoring case.
        /// For example, the filter "sms" matches the ID "SMS00001". A blank filter keeps every
        /// item, and a null field never matches.
        /// </summary>
        protected override bool ItemFilterCheck(CalteVan.Wrapper.ConfigMgrCollectionWrapper item)
        {
            if (string.IsNullOrWhiteSpace(Filter))
            {
                return true;
            }

            string filterLower = Filter.ToLower();
            bool matchesId = item.CollectionID != null && item.CollectionID.ToLower().Contains(filterLower);
            bool matchesName = item.CollectionName != null && item.CollectionName.ToLower().Contains(filterLower);
            return matchesId || matchesName;
        }

        public override async Task LoadAsync()
        {
            _uiLogger?.LogDebug("Querying ConfigMgr for device collections... Using " + (_interactiveScan ? "SQL DB" : "Service") + " for the query");
            bool executed = await ExecuteConfigApiCallAsync(async delegate
            {
                // Both sources are called with an empty string argument, and the chosen source
                // depends on the interactive-scan flag.
                List<ConfigMgrCollection> collections = ((!_interactiveScan) ? (await _configMgrService.GetConfigMgrDeviceCollectionsAsync(string.Empty)) : (await _sqlDbRepository.GetDeviceCollections(string.Empty)));
                foreach (ConfigMgrCollection collection in collections)
                {
                    // Each collection is wrapped so the grid can bind to it and track its
                    // selection.
                    Items.Add(new CalteVan.Wrapper.ConfigMgrCollectionWrapper(collection));
                }

                // Preselection runs after all items have been added, so a match can be found
                // wherever it appears in the list.
                if (!string.IsNullOrWhiteSpace(CurrentCollectionId))
                {
                    CalteVan.Wrapper.ConfigMgrCollectionWrapper matchedItem = Items.FirstOrDefault((CalteVan.Wrapper.ConfigMgrCollectionWrapper i) => string.Equals(i.CollectionID, CurrentCollectionId, StringComparison.OrdinalIgnoreCase));
                    if (matchedItem != null)
                    {
                        matchedItem.IsSelected = true;
                    }
                }
            }, "querying for ConfigMgr device collections", "ConfigMgr query failed");
            // When the wrapped call reports it did not succeed, the picker's DialogResult is set
            // to false, the same result as a cancel.
            if (!executed)
            {
                DialogResult = false;
            }
        }
    }
}
