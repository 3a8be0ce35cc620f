using System.Collections.Generic;
using System.Reflection;
using AlroRex.ConfigMgr;
using AlroRex.Settings;
using TordeNia;
using Xunit;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;

namespace CalteVan.Tests
{
    /// <summary>
    /// The ConfigMgr scan tab's query (ScanTabViewModelBase needs CollectionViewSource, which Mono
    /// lacks): the SQL that the database helper builds from the managed applications it searches.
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
    }
}
