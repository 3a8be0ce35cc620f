using System;
using System.Linq;
using System.Runtime.Remoting.Messaging;
using System.Runtime.Remoting.Proxies;
using System.Threading.Tasks;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Events;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using AlroRex.UI.Services;
using CalteVan.DI;
using CalteVan.ViewModel;
using CalteVan.ViewModel.Intune;
using Microsoft.Extensions.DependencyInjection;
using TordeNia;
using TordeNia.Intune;
using Xunit;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>
    /// The alerts' webhook list and a tenant's Intune options against the service's Config API served
    /// in-process. Adding or editing a webhook, and the tenant list's add and remove, open WPF windows
    /// or live in the tree tabs (CollectionViewSource), which Mono can't run: these tests take the
    /// jobs' parts that name no WPF type.
    /// </summary>
    [Collection(nameof(SettingsJobTests))]
    public class AlertsAndTenantJobTests
    {
        /// <summary>Answers the calls a test names; any other call fails the test.</summary>
        internal sealed class Answering<T> : RealProxy
        {
            private readonly Func<string, object[], object> _answer;

            private Answering(Func<string, object[], object> answer) : base(typeof(T)) => _answer = answer;

            public static T Create(Func<string, object[], object> answer) => (T)new Answering<T>(answer).GetTransparentProxy();

            public override IMessage Invoke(IMessage msg)
            {
                var call = (IMethodCallMessage)msg;
                return new ReturnMessage(_answer(call.MethodName, call.InArgs), null, 0, call.LogicalCallContext, call);
            }
        }

        internal static ISubFormFactory NoDialogs() =>
            Answering<ISubFormFactory>.Create((name, args) => throw new InvalidOperationException("No dialog expected: " + name));

        private static IMessageDialogService Answer(MessageDialogResult result) =>
            Answering<IMessageDialogService>.Create((name, args) => result);

        [Fact]
        public async Task Removing_a_webhook_after_the_confirmation_and_Apply_leaves_the_service_the_others()
        {
            using (var service = new SettingsJobTests.InProcessService())
            {
                CoreSettings initial = service.Settings.GetCoreSettings();
                initial.WebhookNotifications = true;
                initial.NotificationWebhooks.Add(new NotificationWebhook { Label = "Ops", WebHook = "https://hooks.example.test/ops" });
                initial.NotificationWebhooks.Add(new NotificationWebhook { Label = "Desk", WebHook = "https://hooks.example.test/desk" });
                service.Settings.SaveCoreSettings(initial);

                var uiSettings = service.Ui.Services.GetRequiredService<ICoreSettingsService>();
                var settingsClient = service.Ui.Services.GetRequiredService<ISettingsConfigApiClient>();
                var declined = new WebhookListControlViewModel(uiSettings, NoDialogs(), settingsClient, new EventAggregator(), Answer(MessageDialogResult.No));
                Assert.Equal(new[] { "Ops", "Desk" }, declined.Webhooks.Select(w => w.Label));
                Assert.False(declined.RemoveCommand.CanExecute(null));

                // Saying No keeps the webhook.
                declined.SelectedWebhook = declined.Webhooks[0];
                declined.RemoveCommand.Execute(null);
                Assert.Equal(2, declined.Webhooks.Count);

                var list = new WebhookListControlViewModel(uiSettings, NoDialogs(), settingsClient, new EventAggregator(), Answer(MessageDialogResult.Yes));
                list.SelectedWebhook = list.Webhooks[0];
                list.RemoveCommand.Execute(null);
                Assert.Null(list.SelectedWebhook);
                Assert.True(list.HasChanges);

                // With webhooks off, the list can't be edited.
                list.WebhooksEnabled = false;
                Assert.False(list.AddCommand.CanExecute(null));

                CoreSettings toSave = uiSettings.GetCoreSettings();
                list.SetSettings(toSave);
                Assert.True((await uiSettings.SaveCoreSettingsAsync(toSave)).Success);

                CoreSettings saved = service.Settings.GetCoreSettings();
                Assert.False(saved.WebhookNotifications);
                Assert.Equal(new[] { "Desk" }, saved.NotificationWebhooks.Select(w => w.Label));
            }
        }

        [Fact]
        public async Task A_tenants_sign_in_edits_reach_the_service_on_Apply_and_leave_the_other_tenant_alone()
        {
            using (var service = new SettingsJobTests.InProcessService())
            {
                var pilot = new Tenant();
                pilot.AuthenticationSettings.FriendlyName = "Pilot";
                var production = new Tenant();
                production.AuthenticationSettings.FriendlyName = "Production";
                CoreSettings initial = service.Settings.GetCoreSettings();
                initial.IntuneTenants.Add(pilot);
                initial.IntuneTenants.Add(production);
                service.Settings.SaveCoreSettings(initial);

                IServiceProvider ui = service.Ui.Services;
                var uiSettings = ui.GetRequiredService<ICoreSettingsService>();
                CoreSettings shown = uiSettings.GetCoreSettings();
                var options = new IntuneOptionsViewModel(shown, shown.IntuneTenants.Single(t => t.Id == pilot.Id), null,
                    ui.GetRequiredService<IIntuneClient>(), ui.GetRequiredService<ICertificateClient>(), uiSettings, new EventAggregator(),
                    NoDialogs(), null, Answer(MessageDialogResult.OK), ui.GetRequiredService<ITenantIconClient>());
                Assert.Equal("Pilot", options.TenantAuth.FriendlyName);

                options.TenantAuth.ApplicationId = "11111111-2222-3333-4444-555555555555";
                options.TenantAuth.FriendlyName = "Pilot ring";
                CoreSettings toSave = uiSettings.GetCoreSettings();
                options.SetSettings(toSave);
                Assert.True((await uiSettings.SaveCoreSettingsAsync(toSave)).Success);

                CoreSettings saved = service.Settings.GetCoreSettings();
                Tenant savedPilot = saved.IntuneTenants.Single(t => t.Id == pilot.Id);
                Assert.Equal("11111111-2222-3333-4444-555555555555", savedPilot.AuthenticationSettings.ApplicationId);
                Assert.Equal("Pilot ring", savedPilot.AuthenticationSettings.FriendlyName);
                Assert.Equal("Production", saved.IntuneTenants.Single(t => t.Id == production.Id).AuthenticationSettings.FriendlyName);

                // A tenant added in the tab stays in its list only; its page's Apply adds it to the settings.
                var lab = new Tenant();
                var labOptions = new IntuneOptionsViewModel(shown, lab, null,
                    ui.GetRequiredService<IIntuneClient>(), ui.GetRequiredService<ICertificateClient>(), uiSettings, new EventAggregator(),
                    NoDialogs(), null, Answer(MessageDialogResult.OK), ui.GetRequiredService<ITenantIconClient>());
                labOptions.TenantAuth.FriendlyName = "Lab";
                CoreSettings withLab = uiSettings.GetCoreSettings();
                labOptions.SetSettings(withLab);
                Assert.True((await uiSettings.SaveCoreSettingsAsync(withLab)).Success);
                Assert.Equal("Lab", service.Settings.GetCoreSettings().IntuneTenants.Single(t => t.Id == lab.Id).AuthenticationSettings.FriendlyName);
            }
        }
    }
}
