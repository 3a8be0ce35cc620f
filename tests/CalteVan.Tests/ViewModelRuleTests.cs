using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Runtime.Serialization;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Scheduling;
using CalteVan.UIResources;
using CalteVan.ViewModel;
using CalteVan.ViewModel.ProductTree;
using CalteVan.ViewModel.Settings;
using CalteVan.ViewModel.Intune;
using CalteVan.ViewModel.Intune.AssignmentManager;
using CalteVan.Wrapper.Intune;
using TordeNia.Intune;
using TordeNia;
using Xunit;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>The rules the view models rest on: the sync timeline's schedule conflicts and the product filters.</summary>
    public class ViewModelRuleTests
    {
        private static readonly DateTime Now = new DateTime(2026, 3, 2, 8, 0, 0);

        private static SyncScheduleTimelineRun Run(Guid scheduleId, string name, int startHour, int minutes, params string[] keys) =>
            new SyncScheduleTimelineRun
            {
                ScheduleId = scheduleId,
                ScheduleName = name,
                StartLocal = Now.Date.AddHours(startHour),
                EndLocal = Now.Date.AddHours(startHour).AddMinutes(minutes),
                ResourceKeys = keys.ToList()
            };

        private static SyncTimelineEvent PlannedEventOf(SyncTimelineChart chart, Guid scheduleId) =>
            chart.Rows.Single(r => r.ScheduleId == scheduleId).Events.Single();

        [Theory]
        [InlineData(ScheduleOverlapBehavior.Wait)]
        [InlineData(ScheduleOverlapBehavior.Skip)]
        public void A_run_that_overlaps_another_schedule_on_a_shared_target_waits_for_it_or_is_skipped(ScheduleOverlapBehavior behavior)
        {
            Guid nightly = Guid.NewGuid(), tenant = Guid.NewGuid(), other = Guid.NewGuid();
            var timeline = new SyncScheduleTimeline
            {
                FromLocal = Now,
                ToLocal = Now.AddDays(1),
                NowLocal = Now,
                Runs =
                {
                    Run(nightly, "Nightly", 10, 60, "wsus"),
                    // Planned during Nightly, on the same target.
                    Run(tenant, "Tenant", 10, 30, "wsus"),
                    // Planned during Nightly too, but on another target: never held back.
                    Run(other, "Other", 10, 30, "intune")
                }
            };
            var schedules = new List<SyncTimelineScheduleInfo>
            {
                new SyncTimelineScheduleInfo { Id = nightly, Name = "Nightly" },
                new SyncTimelineScheduleInfo { Id = tenant, Name = "Tenant", OverlapBehavior = behavior },
                new SyncTimelineScheduleInfo { Id = other, Name = "Other", OverlapBehavior = behavior }
            };

            SyncTimelineChart chart = SyncTimelineBuilder.BuildChart(timeline, schedules);

            SyncTimelineEvent held = PlannedEventOf(chart, tenant);
            if (behavior == ScheduleOverlapBehavior.Wait)
            {
                Assert.Equal(SyncTimelineMarkerKind.Waiting, held.Kind);
                Assert.Equal(Now.Date.AddHours(11), held.StartLocal);
                Assert.Contains("Waits for Nightly", held.Tip.Warning);
            }
            else
            {
                Assert.Equal(SyncTimelineMarkerKind.Skipped, held.Kind);
                Assert.Equal(Now.Date.AddHours(10), held.StartLocal);
                Assert.Contains("Skipped if Nightly", held.Tip.Warning);
            }

            SyncTimelineEvent free = PlannedEventOf(chart, other);
            Assert.Equal(SyncTimelineMarkerKind.Planned, free.Kind);
            Assert.Equal(Now.Date.AddHours(10), free.StartLocal);
        }

        [Fact]
        public void A_run_pushed_back_by_waiting_makes_a_later_run_on_the_same_target_wait_too()
        {
            Guid first = Guid.NewGuid(), second = Guid.NewGuid(), third = Guid.NewGuid();
            var timeline = new SyncScheduleTimeline
            {
                FromLocal = Now,
                ToLocal = Now.AddDays(1),
                NowLocal = Now,
                Runs =
                {
                    Run(first, "First", 10, 60, "wsus"),
                    Run(second, "Second", 11, 30, "wsus"),
                    Run(third, "Third", 10, 45, "wsus")
                }
            };
            var schedules = new[] { first, second, third }
                .Select(id => new SyncTimelineScheduleInfo { Id = id, Name = id.ToString() }).ToList();

            SyncTimelineChart chart = SyncTimelineBuilder.BuildChart(timeline, schedules);

            // Third (10:00, 45 min) waits for First until 11:00 and so runs 11:00-11:45; Second,
            // planned at 11:00, then waits for the shifted Third.
            Assert.Equal(Now.Date.AddHours(11), PlannedEventOf(chart, third).StartLocal);
            SyncTimelineEvent secondEvent = PlannedEventOf(chart, second);
            Assert.Equal(SyncTimelineMarkerKind.Waiting, secondEvent.Kind);
            Assert.Equal(Now.Date.AddHours(11).AddMinutes(45), secondEvent.StartLocal);
        }

        [Fact]
        public void Filters_that_do_not_apply_to_a_product_kind_are_dropped_for_it()
        {
            ProductFilterCriteria Criteria() => new ProductFilterCriteria
            {
                HasAssignments = true,
                HasIntuneEsp = false,
                HasConfigMgrSecurityScopes = true,
                IsMetadataOnly = true,
                HasConfigurations = true,
                HasPreScript = true
            };

            ProductFilterCriteria intune = Criteria();
            intune.StripInapplicableFilters(ProductType.IntuneApp, allowMultipleConfigurations: true);
            Assert.True(intune.HasAssignments);
            Assert.False(intune.HasIntuneEsp);
            Assert.Null(intune.HasConfigMgrSecurityScopes);
            Assert.Null(intune.IsMetadataOnly);

            ProductFilterCriteria configMgr = Criteria();
            configMgr.StripInapplicableFilters(ProductType.ConfigMgrCustomApp, allowMultipleConfigurations: false);
            Assert.True(configMgr.HasConfigMgrSecurityScopes);
            Assert.Null(configMgr.HasAssignments);
            Assert.Null(configMgr.HasConfigurations);

            ProductFilterCriteria wsus = Criteria();
            wsus.StripInapplicableFilters(ProductType.WsusUpdate);
            Assert.True(wsus.IsMetadataOnly);
            Assert.Null(wsus.HasAssignments);
            Assert.Null(wsus.HasConfigMgrSecurityScopes);
            // A filter that applies to every kind stays.
            Assert.True(wsus.HasPreScript);
        }

        [Fact]
        public void A_saved_filter_preset_restores_every_tri_state_and_the_languages()
        {
            var saved = new ProductFilterCriteria { ByEnabled = false, Msi = true, IsPaused = null };
            saved.SelectedLanguages.Add("en-US");
            saved.SelectedLanguages.Add("de-DE");

            var restored = new ProductFilterCriteria { Msi = false, IsPaused = true };
            restored.Apply(saved.Capture(ProductType.WsusUpdate.ToString()));

            Assert.False(restored.ByEnabled);
            Assert.True(restored.Msi);
            Assert.Null(restored.IsPaused);
            Assert.True(restored.HasAnyActive);
            Assert.Equal(new[] { "de-DE", "en-US" }, restored.SelectedLanguages.OrderBy(l => l));
        }
            [Fact]
        public void Only_sessions_idle_past_the_threshold_can_be_disconnected_except_on_the_server()
        {
            DateTime nowUtc = new DateTime(2026, 3, 2, 12, 0, 0, DateTimeKind.Utc);
            var sessions = new List<UiSessionInfo>
            {
                new UiSessionInfo { SessionId = "busy", UserName = "ann", MachineName = "pc1", SessionStartedUtc = nowUtc.AddHours(-1), IdleDuration = TimeSpan.FromMinutes(5) },
                // No idle time reported: the last heartbeat tells it (20 minutes ago).
                new UiSessionInfo { SessionId = "quiet", UserName = "bob", MachineName = "pc2", SessionStartedUtc = nowUtc.AddHours(-2), LastHeartbeatUtc = nowUtc.AddMinutes(-20) },
                null
            };

            List<SessionPickerItem> remote = SessionDisconnectPolicy.BuildSelectableSessions(sessions, false, TimeSpan.FromMinutes(15), nowUtc);
            Assert.Equal(new[] { "quiet" }, remote.Select(i => i.SessionId));
            Assert.Contains("idle 20 min", remote[0].DisplayText);

            List<SessionPickerItem> onServer = SessionDisconnectPolicy.BuildSelectableSessions(sessions, true, TimeSpan.FromMinutes(15), nowUtc);
            Assert.Equal(new[] { "busy", "quiet" }, onServer.Select(i => i.SessionId));
        }
            [Fact]
        public void The_filter_pane_keeps_the_products_that_every_active_filter_agrees_with()
        {
            string folder = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            System.IO.Directory.CreateDirectory(folder);
            try
            {
                var settings = new AlroRex.Services.CoreSettingsService(
                    new AlroRex.Repositories.XmlCoreSettingsRepository(System.IO.Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef"),
                    new AlroRex.Events.EventAggregator(), SettingsJobTests.Loggers, new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests"));
                Product reader = new Product { Name = "Reader", ProductId = Guid.NewGuid(), InstallerType = Product.InstallerTypeOptions.MSI };
                Product editor = new Product { Name = "Editor", ProductId = Guid.NewGuid(), InstallerType = Product.InstallerTypeOptions.EXE };
                Product viewer = new Product { Name = "Viewer", ProductId = Guid.NewGuid(), InstallerType = Product.InstallerTypeOptions.MSI };
                var vendor = new Vendor { Name = "Contoso" };
                vendor.Products.AddRange(new[] { reader, editor, viewer });

                var pane = new AdvancedFilterPaneViewModel(settings) { ProductType = ProductType.WsusUpdate };
                // Only Reader is checked in the tree.
                pane.LiveEnabledProductIdsProvider = () => new HashSet<Guid> { reader.ProductId.Value };
                pane.SetVendors(new List<Vendor> { vendor }, emitRefresh: false);
                int changes = 0;
                pane.FilterChanged += (_, _) => changes++;
                IEnumerable<string> Shown() => new[] { reader, editor, viewer }
                    .Where(p => pane.ProductMatchesFiltersIndexed(p.ProductId.Value)).Select(p => p.Name);

                // No filter: everything shows.
                Assert.Equal(new[] { "Reader", "Editor", "Viewer" }, Shown());

                pane["ByEnabled"] = false;
                Assert.Equal(new[] { "Editor", "Viewer" }, Shown());
                Assert.True(pane.HasSelectionDependentFilters);

                // Filters combine: unchecked MSI products only.
                pane["Msi"] = true;
                Assert.Equal(new[] { "Viewer" }, Shown());
                Assert.Equal(true, pane["Msi"]);

                pane["ByEnabled"] = true;
                Assert.Equal(new[] { "Reader" }, Shown());

                // Checking Viewer changes nothing until the index is rebuilt from the live selection.
                pane.LiveEnabledProductIdsProvider = () => new HashSet<Guid> { reader.ProductId.Value, viewer.ProductId.Value };
                Assert.Equal(new[] { "Reader" }, Shown());
                pane.RebuildFilterIndexFromLiveState();
                Assert.Equal(new[] { "Reader", "Viewer" }, Shown());

                pane.ClearFiltersCommand.Execute(null);
                Assert.False(pane.HasActiveFilters);
                Assert.Equal(new[] { "Reader", "Editor", "Viewer" }, Shown());
                Assert.Equal(4, changes);
            }
            finally
            {
                System.IO.Directory.Delete(folder, true);
            }
        }
            [Fact]
        public void An_assignment_deadline_must_follow_its_availability_and_the_snooze_fits_the_grace_period()
        {
            var now = new DateTime(2026, 3, 2, 9, 0, 0);
            var fixedDates = new AssignmentEditorViewModel(new mobileAppAssignmentSettings(), MobileAppAssignment.installIntent.required,
                mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe, "Pilot", () => now);
            fixedDates.HasAvailability = true;
            fixedDates.Availability = now.AddDays(2);
            fixedDates.HasDeadline = true;
            fixedDates.Deadline = now.AddDays(1);
            Assert.False(fixedDates.IsProperlySetup);
            Assert.False(fixedDates.OkCommand.CanExecute(null));
            fixedDates.Deadline = now.AddDays(3);
            Assert.True(fixedDates.OkCommand.CanExecute(null));
            Assert.Equal(now.AddDays(3).Ticks, fixedDates.AssignmentSettings.installTimeSettings.deadlineDateTime.Value.Ticks);

            // Offsets compare days and times of day: 2 days at 10:00 is later than 2 days at 09:00.
            var offsets = new AssignmentEditorViewModel(new mobileAppAssignmentSettings(), MobileAppAssignment.installIntent.required,
                mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.offset, "Pilot", () => now)
            {
                HasAvailability = true,
                AvailabilityOffsetDays = 2,
                Availability = now.Date.AddHours(10),
                HasDeadline = true,
                DeadlineOffsetDays = 2,
                Deadline = now.Date.AddHours(9)
            };
            Assert.False(offsets.IsProperlySetup);
            offsets.DeadlineOffsetDays = 3;
            Assert.True(offsets.IsProperlySetup);

            // An app that is only offered has no deadline.
            var available = new AssignmentEditorViewModel(new mobileAppAssignmentSettings(), MobileAppAssignment.installIntent.available,
                mobileAppAssignmentSettingsInstallTimeSettings.mobileAppAssignmentSettingsInstallTime.fixe, "All users", () => now) { HasAvailability = true, HasDeadline = true };
            Assert.False(available.HasDeadline);

            // The snooze needs the grace period and stays within half of what the countdown leaves.
            fixedDates.HasSnooze = true;
            Assert.False(fixedDates.HasSnooze);
            fixedDates.HasRestartGracePeriod = true;
            fixedDates.GracePeriodMinutes = 60;
            fixedDates.CountdownMinutes = 20;
            fixedDates.HasSnooze = true;
            fixedDates.SnoozeMinutes = 240;
            Assert.Equal(20, fixedDates.SnoozeMinutes);
            mobileAppAssignmentSettingsRestartSettings restart = fixedDates.AssignmentSettings.restartSettings;
            Assert.Equal(60, restart.gracePeriodInMinutes);
            Assert.Equal(20, restart.countdownDisplayBeforeRestartInMinutes);
            Assert.Equal(20, restart.restartNotificationSnoozeDurationInMinutes);
            fixedDates.HasRestartGracePeriod = false;
            Assert.False(fixedDates.HasSnooze);
            Assert.Null(fixedDates.AssignmentSettings.restartSettings);
        }

        [Fact]
        public void Checking_All_Users_in_the_group_picker_counts_it_once_and_hands_on_no_group()
        {
            var picker = new EntraIDGroupSelectorViewModel(Guid.NewGuid(), null, null, null);
            picker.AllGroups.Single(g => g.Id == "AllUsers").IsSelected = true;

            Assert.True(picker.IsAllUserSelected);
            Assert.Equal(1, picker.SelectedCount);
            Assert.Empty(picker.SelectedGroupsList);
        }

        [Fact]
        public void Lowering_the_pickers_selection_limit_below_its_selection_updates_the_selected_count()
        {
            // The base picker's count (this picker shows its own count of its groups).
            var groups = new EntraIDGroupSelectorViewModel(Guid.NewGuid(), null, null, null);
            PickerViewModelBase<AzureGroupItemViewModel> picker = groups;
            foreach (var group in groups.AllGroups)
            {
                group.IsSelected = true;
            }
            Assert.Equal(2, picker.SelectedCount);

            picker.MaxSelectionCount = 1;

            Assert.Equal(1, groups.AllGroups.Count(g => g.IsSelected));
            Assert.Equal(1, picker.SelectedCount);
        }

        [Fact]
        public void The_return_codes_of_a_product_without_its_own_list_open_with_the_standard_codes()
        {
            var codes = new ReturnCodesViewModel(new Product { Name = "Reader", ReturnCodes = null });

            Assert.Contains(codes.ReturnCodes, c => c.Code == 3010 && c.Type == ReturnCodeType.SoftReboot);
        }

        [Fact]
        public void The_signing_certificates_name_shows_when_its_lookup_ends_and_reading_it_does_not_wait_for_the_lookup()
        {
            var lookup = new TaskCompletionSource<CertificateDto>();
            var client = AlertsAndTenantJobTests.Answering<ICertificateClient>.Create((name, args) => lookup.Task);
            var options = new PublishingOptionsWrapper(new PublishingOptions { CodeSigningCertificateThumbprint = "AB12CD", CodeSigningCertificateStoreName = "My" });
            // Built as its constructor builds it, less the dialog factory, whose proxy Mono can't
            // always make: it names WPF types.
            var control = (IntuneAppOptionsControlViewModel)FormatterServices.GetUninitializedObject(typeof(IntuneAppOptionsControlViewModel));
            void Set(string field, object value) => typeof(IntuneAppOptionsControlViewModel).GetField(field, BindingFlags.Instance | BindingFlags.NonPublic).SetValue(control, value);
            Set("<Options>k__BackingField", options);
            Set("_certificateClient", client);
            Set("<DisplayCodeSigningCertCommand>k__BackingField", new DelegateCommand(() => { }, (Func<bool>)Delegate.CreateDelegate(typeof(Func<bool>), control, "CanDisplayCodeSigningCert")));
            var raised = new ManualResetEventSlim();
            control.PropertyChanged += (s, e) => { if (e.PropertyName == nameof(control.CodeSigningCertificateDisplayText)) raised.Set(); };

            // The binding reads on the UI thread, which must not wait for the service.
            Task<string> read = Task.Run(() => control.CodeSigningCertificateDisplayText);
            Assert.True(read.Wait(TimeSpan.FromSeconds(5)), "Reading the display text waited for the certificate lookup");
            Assert.Equal("AB12CD", read.Result);
            Assert.False(control.DisplayCodeSigningCertCommand.CanExecute(null));

            lookup.SetResult(new CertificateDto { FriendlyName = "Contoso code signing" });
            Assert.True(raised.Wait(TimeSpan.FromSeconds(5)));
            Assert.Equal("Contoso code signing", control.CodeSigningCertificateDisplayText);
            Assert.True(control.DisplayCodeSigningCertCommand.CanExecute(null));
        }
    }
}
