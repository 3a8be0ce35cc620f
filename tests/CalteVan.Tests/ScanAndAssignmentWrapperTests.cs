using System.Collections.Generic;
using System.Linq;
using AlroRex.Settings;
using CalteVan.Wrapper;
using TordeNia;
using TordeNia.Intune;
using Xunit;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>The scan tabs' filter and database settings, and the Intune assignment rows.</summary>
    public class ScanAndAssignmentWrapperTests
    {
        private static List<string> Errors(NotifyDataErrorInfoBase wrapper, string property) =>
            (wrapper.GetErrors(property) as IEnumerable<string>)?.ToList() ?? new List<string>();

        [Fact]
        public void The_device_count_filter_takes_effect_only_when_applied_and_never_when_negative()
        {
            var filter = new ManagedAppFilterWrapper(new ManagedAppFilter());

            filter.AppCountFilter = 25;
            filter.ComparisonOperator = ComparisonOperator.LessThan;
            Assert.Equal(1, filter.AppliedAppCountFilter);

            Assert.True(filter.ApplyCountFilter());
            Assert.Equal(25, filter.AppliedAppCountFilter);
            Assert.Equal(ComparisonOperator.LessThan, filter.AppliedComparisonOperator);

            filter.AppCountFilter = -1;
            Assert.False(filter.ApplyCountFilter());
            Assert.Equal(25, filter.AppliedAppCountFilter);

            filter.Reset();
            Assert.False(filter.HasErrors);
            Assert.Equal(1, filter.AppliedAppCountFilter);
            Assert.Equal(ComparisonOperator.GreaterThanOrEqual, filter.AppliedComparisonOperator);
        }

        [Fact]
        public void The_language_filter_offers_the_loaded_languages_and_passes_all_while_none_is_chosen()
        {
            var filter = new ManagedAppFilterWrapper(new ManagedAppFilter());
            filter.SetLanguageOptions(new[] { "en-US", "", "de-DE", "EN-us", null });
            Assert.Equal(new[] { "de-DE", "en-US" }, filter.LanguageOptions);
            Assert.True(filter.MatchesLanguage("fr-FR"));

            filter.SelectedLanguages.Add("de-DE");
            Assert.True(filter.MatchesLanguage("DE-de"));
            Assert.False(filter.MatchesLanguage("en-US"));

            filter.SetLanguageOptions(new[] { "en-US" });
            Assert.Empty(filter.SelectedLanguages);
        }

        [Fact]
        public void A_sql_sign_in_to_the_configmgr_database_needs_a_user_name_and_password()
        {
            var settings = new DbScanSettingWrapper(new CoreSettings());
            settings.ScanSccmServerName = "cm01.contoso.local";
            settings.ScanSccmDatabaseName = "CM_TST";
            settings.ScanSccmConnectionMethod = ScanSccmAuthMethod.CurrentUser;
            Assert.True(settings.AuthConfigured);

            settings.ScanSccmConnectionMethod = ScanSccmAuthMethod.SqlUser;
            Assert.False(settings.AuthConfigured);
            Assert.Equal(new[] { "Please provide a SQL username" }, Errors(settings, nameof(settings.ScanSccmUsername)));
            Assert.Equal(new[] { "Please provide a SQL password" }, Errors(settings, nameof(settings.ScanSccmPassword)));

            settings.ScanSccmUsername = "svc_scan";
            settings.ScanSccmPassword = "secret";
            Assert.True(settings.AuthConfigured);
            Assert.False(settings.HasErrors);

            settings.ScanSccmDatabaseName = " ";
            Assert.False(settings.AuthConfigured);
            Assert.NotEmpty(Errors(settings, nameof(settings.ScanSccmDatabaseName)));
        }

        [Fact]
        public void Excluding_a_group_turns_its_target_into_an_exclusion_without_a_filter()
        {
            var assignment = new MobileAppAssignmentWrapper(new MobileAppAssignment
            {
                intent = MobileAppAssignment.installIntent.required,
                target = new deviceAndAppManagementAssignmentTarget
                {
                    groupId = "5d3f0c2a-0000-4000-8000-000000000001",
                    groupName = "Finance",
                    deviceAndAppManagementAssignmentFilterType = deviceAndAppManagementAssignmentTarget.FilterType.include,
                    deviceAndAppManagementAssignmentFilterId = "f-1",
                    filterName = "Corporate laptops"
                }
            });
            Assert.Equal("Include", assignment.Mode);
            Assert.Equal("Corporate laptops", assignment.FilterNameDisplay);

            assignment.Mode = "Exclude";

            Assert.True(assignment.IsExcludeMode);
            Assert.Equal("#microsoft.graph.exclusionGroupAssignmentTarget", assignment.Model.target.odataType);
            Assert.Equal("None", assignment.FilterMode);
            Assert.Null(assignment.Model.target.deviceAndAppManagementAssignmentFilterId);
            Assert.Equal(string.Empty, assignment.FilterNameDisplay);
        }
    }
}
