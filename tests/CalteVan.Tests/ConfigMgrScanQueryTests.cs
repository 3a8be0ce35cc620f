using System.Collections.Generic;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading.Tasks;
using AlroRex.ConfigMgr;
using AlroRex.Exceptions;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.UIResources;
using CalteVan.ViewModel.ConfigMgr;
using CalteVan.Wrapper;
using TordeNia;
using Xunit;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;
using static CalteVan.Tests.AlertsAndTenantJobTests;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>
    /// The ConfigMgr scan tab's query (ScanTabViewModelBase needs CollectionViewSource, which Mono
    /// lacks): the SQL that the database helper builds from the managed applications it searches,
    /// and what the tab shows when the query fails.
    /// </summary>
    public class ConfigMgrScanQueryTests
    {
        private static List<string> Queries(ConfigMgrDbHelper helper, IEnumerable<ManagedApp> apps, bool canUseInstalledSoftware, bool enforce, bool summarize)
        {
            MethodInfo build = typeof(ConfigMgrDbHelper).GetMethod("GetManagedAppQuery", BindingFlags.Instance | BindingFlags.NonPublic);
            return (List<string>)build.Invoke(helper, new object[] { apps, canUseInstalledSoftware, enforce, summarize });
        }

        [Fact]
        public void Each_application_is_searched_in_the_inventory_view_of_its_target_with_its_filters_quoted()
        {
            var settings = new CoreSettings { DeviceCollection = "SMS0'1" };
            var apps = new List<ManagedApp>
            {
                new ManagedApp { ApplicationName = "Reader", SqlIncludeFilter = "Contoso Reader%", SqlVersionInclude = "%", SqlSearchTarget = SQLSearchTargets.Target32Bit },
                new ManagedApp { ApplicationName = "Editor", SqlIncludeFilter = "Editor", SqlExcludeFilter = "Editor Beta", SqlVersionInclude = "2.%", SqlSearchTarget = SQLSearchTargets.Target64Bit },
                new ManagedApp { ApplicationName = "Tool", SqlIncludeFilter = "O'Brien Tool", SqlVersionInclude = "%", SqlSearchTarget = SQLSearchTargets.TargetDefault },
                // No include filter: never searched.
                new ManagedApp { ApplicationName = "Unsearched", SqlVersionInclude = "%" }
            };

            // No database here: the helper's connection fails and is only logged.
            using var helper = new ConfigMgrDbHelper(settings);
            List<string> summary = Queries(helper, apps, false, false, true);
            Assert.Equal(4, summary.Count);
            Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS arp INNER JOIN v_FullCollectionMembership fcm ON fcm.CollectionID = 'SMS0''1'", summary[0]);
            Assert.Contains("'Target32Bit' AS [FromView]", summary[0]);
            Assert.EndsWith("WHERE (arp.DisplayName0 LIKE 'Contoso Reader%') GROUP BY arp.DisplayName0, arp.Version0", summary[0]);
            Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS_64 arp", summary[1]);
            Assert.Contains("WHERE (arp.DisplayName0 = 'Editor' AND NOT arp.DisplayName0 = 'Editor Beta' AND arp.Version0 LIKE '2.%')", summary[1]);
            // A default target without installed-software data is searched in both views.
            Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS_64 arp", summary[2]);
            Assert.Contains("FROM dbo.v_GS_ADD_REMOVE_PROGRAMS arp", summary[3]);
            Assert.All(summary.GetRange(2, 2), q => Assert.Contains("(arp.DisplayName0 = 'O''Brien Tool')", q));
            Assert.All(summary, q => Assert.Contains("COUNT(DISTINCT arp.ResourceID) as [InstallCount]", q));
            Assert.DoesNotContain(summary, q => q.Contains("Unsearched"));

            // Enforced installed software: one query there for every application, listing devices.
            settings.DeviceCollection = string.Empty;
            List<string> devices = Queries(helper, apps, true, true, false);
            string installed = Assert.Single(devices);
            Assert.Contains("FROM dbo.v_GS_INSTALLED_SOFTWARE arp  INNER JOIN v_R_System s ON s.ResourceID = arp.ResourceID", installed);
            Assert.Contains("(arp.ProductName0 LIKE 'Contoso Reader%') OR (arp.ProductName0 = 'Editor' AND NOT arp.ProductName0 = 'Editor Beta' AND arp.ProductVersion0 LIKE '2.%') OR (arp.ProductName0 = 'O''Brien Tool')", installed);
            Assert.DoesNotContain("GROUP BY", installed);
        }

        [Fact]
        public async Task A_query_that_the_service_fails_on_the_installed_programs_view_shows_its_error()
        {
            // The tab's constructor needs CollectionViewSource: the query runs on the fields it would set.
            var tab = (ConfigMgrBaseScanTabViewModel)FormatterServices.GetUninitializedObject(typeof(ConfigMgrBaseScanTabViewModel));
            void Set(string field, object value) => typeof(ConfigMgrBaseScanTabViewModel).GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(tab, value);
            var settings = new CoreSettings();
            Set("_coreSettingsService", Answering<ICoreSettingsService>.Create((name, args) => settings));
            Set("<Settings>k__BackingField", new DbScanSettingWrapper(settings));
            Set("<Filter>k__BackingField", new ManagedAppFilterWrapper(new ManagedAppFilter()));
            Set("<QueryCommand>k__BackingField", new DelegateCommand(() => { }));
            Set("<ExportToCsvCommand>k__BackingField", new DelegateCommand(() => { }));
            Set("_currentManagedApps", new List<ManagedApp>());
            Set("_configMgrService", Answering<IConfigMgrService>.Create((name, args) =>
                Task.FromException<List<ManagedApp>>(new ConfigApiException("Invalid object name 'dbo.v_Add_Remove_Programs'.", 500))));
            string shown = null;
            tab.MessageDialogService = Answering<IMessageDialogService>.Create((name, args) => { shown = (string)args[0]; return MessageDialogResult.OK; });

            await (Task)typeof(ConfigMgrBaseScanTabViewModel).GetMethod("OnQueryExecuteAsync", BindingFlags.Instance | BindingFlags.NonPublic).Invoke(tab, null);

            Assert.Equal("An error occurred while querying managed applications: Invalid object name 'dbo.v_Add_Remove_Programs'.", shown);
            Assert.False(tab.IsLoading);
        }
    }
}
