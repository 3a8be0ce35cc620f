using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Threading;
using System.Threading.Tasks;
using System.Web.Http;
using System.Web.Http.Results;
using System.Xml.Linq;
using AlroRex.ConfigApi.Controllers;
using AlroRex.ConfigApi.DTOs;
using AlroRex.Events;
using AlroRex.Extensions;
using AlroRex.Factories;
using AlroRex.Factories.Interfaces;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.Interfaces;
using AlroRex.Settings;
using BeldaVia;
using evlaDex.Shared.Enums;
using Microsoft.Extensions.DependencyInjection;
using TallaLin.Implementations;
using TordeNia;
using TordeNia.Localization;
using velveren.Logger;
using Xunit;
using static PelbeFen.Enums;

namespace AlroRex.Tests
{
    /// <summary>The settings programs' test and localisation actions, through the controller as the service joins it.</summary>
    public class SettingsActionsTests : IDisposable
    {
        private readonly string _dir = Path.Combine(Path.GetTempPath(), "AlroRexSettingsActions_" + Guid.NewGuid().ToString("N"));
        private readonly ServiceProvider _provider;

        private sealed class Loggers : ILoggerFactory
        {
            public VelverenLogger CreateInstance(string param) => new VelverenLogger(param, () => new VelverenLoggerConfiguration());
        }

        public SettingsActionsTests()
        {
            Directory.CreateDirectory(_dir);
            var loggers = new Loggers();
            var events = new EventAggregator();
            var settingsPath = Path.Combine(_dir, "Settings.xml");
            var repository = new XmlCoreSettingsRepository(settingsPath, "test-private-key", "test-salt-value", "0123456789abcdef");
            Assert.True(repository.SaveCoreSettings(new CoreSettings(settingsPath, new VelverenCrypto("test-private-key", "test-salt-value", "0123456789abcdef"))).Success);

            var services = new ServiceCollection();
            services.AddSingleton<ICoreSettingsService>(new CoreSettingsService(repository, events, loggers, new Registry(@"SOFTWARE\AlroRexTests")));
            services.AddSingleton<IEventAggregator>(events);
            services.AddSingleton<ILoggerFactory>(loggers);
            services.AddSingleton(new CancellationTokenSource());
            services.AddSingleton<IFactory<IWebProxy>, ProxyFactory>();
            services.AddSingleton<Microsoft.Identity.Client.IMsalHttpClientFactory>(new MsalHttpClientFactory(new System.Net.Http.HttpClient()));
            services.AddGraphMailService();
            services.AddControllersAsServices();
            _provider = services.BuildServiceProvider();
        }

        public void Dispose()
        {
            _provider.Dispose();
            Directory.Delete(_dir, true);
        }

        private CoreSettingsController Controller() => _provider.GetRequiredService<CoreSettingsController>();

        private static T Answer<T>(IHttpActionResult result) => Assert.IsType<OkNegotiatedContentResult<T>>(result).Content;

        [Fact]
        public async Task Webhook_test_posts_the_test_card_and_answers_a_missing_url_as_failed()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            using var server = new HttpListener();
            server.Prefixes.Add($"http://127.0.0.1:{port}/hook/");
            server.Start();
            var received = Task.Run(() =>
            {
                var context = server.GetContext();
                using var reader = new StreamReader(context.Request.InputStream);
                var body = reader.ReadToEnd();
                context.Response.StatusCode = 200;
                context.Response.Close();
                return body;
            });

            var sent = Answer<WebhookTestResultDto>(await Controller().TestWebhookAsync(new WebhookTestRequestDto
            {
                Message = "Hello from the test",
                Webhook = new NotificationWebhook("Team", $"http://127.0.0.1:{port}/hook/", NotificationCategory.All)
            }));

            Assert.True(sent.Success, sent.ErrorMessage);
            Assert.Contains("Hello from the test", await received);

            var failed = Answer<WebhookTestResultDto>(await Controller().TestWebhookAsync(new WebhookTestRequestDto { Webhook = new NotificationWebhook() }));
            Assert.False(failed.Success);
            Assert.Contains("webhook URL cannot be empty", failed.ErrorMessage);
        }

        [Fact]
        public async Task Mail_tests_answer_what_keeps_them_from_sending()
        {
            var mail = Answer<EmailTestResultDto>(await Controller().TestEmailAsync(new EmailTestRequestDto()));
            Assert.False(mail.Success);
            Assert.Contains("mailSettings", mail.ErrorMessage);

            // The saved settings send by SMTP, so no Graph token is there to test.
            var oauth = Answer<OAuthPermissionTestResultDto>(await Controller().TestOAuthPermissionAsync(new EmailTestRequestDto()));
            Assert.False(oauth.AuthenticationSucceeded);
            Assert.False(oauth.HasMailSendPermission);
            Assert.Contains("OAuth mail settings", oauth.ErrorMessage);
        }

        [Fact]
        public async Task Notification_localization_is_saved_where_packages_take_it_and_a_bad_tenant_is_refused()
        {
            var tenantId = Guid.NewGuid();
            var file = Path.Combine(Environment.CurrentDirectory, LOCALIZATION_FOLDER, $"{tenantId}.xml");
            const string xml = "<Languages default=\"de\"><Language name=\"de\"><Update><Header>Aktualisierung</Header></Update></Language></Languages>";
            try
            {
                Assert.IsType<OkResult>(await Controller().SaveNotificationLocalizationAsync(xml, tenantId.ToString()));
                Assert.Equal("Aktualisierung", new LocalizedNotificationSettingsCollection(file).GetItem("de").UpdateStrings.Header);
            }
            finally
            {
                File.Delete(file);
            }

            var refused = await Controller().SaveNotificationLocalizationAsync(xml, "..\\Settings");
            Assert.Equal(HttpStatusCode.BadRequest, (HttpStatusCode)refused.GetType().GetProperty("StatusCode").GetValue(refused));
        }

        [Fact]
        public async Task Sms_provider_test_keeps_the_masked_password_only_for_the_saved_provider_and_login()
        {
            var settingsService = _provider.GetRequiredService<ICoreSettingsService>();
            var saved = settingsService.GetCoreSettings();
            saved.SmsProviderName = "siteserver";
            saved.SmsLogin = @"CORP\admin";
            saved.SmsPassword = "stored-secret";
            Assert.True(settingsService.SaveCoreSettings(saved).Success);
            var loggers = _provider.GetRequiredService<ILoggerFactory>();
            var events = _provider.GetRequiredService<IEventAggregator>();
            var controller = new ConfigMgrController(new ConfigMgrService(new SmsProviderConfigMgrRepository(settingsService, events, loggers), new WmiConfigMgrComponentManager(settingsService, events, loggers), null),
                settingsService, events, loggers, new CancellationTokenSource(), null);
            const string mask = "••••••••••••••••••••••••••••••••";

            Assert.True(Answer<SmsProviderTestResultDto>(await controller.TestConnectionAsync(new SmsProviderTestRequestDto { SmsProviderName = "siteserver", SmsLogin = @"CORP\admin", SmsPassword = mask })).Success);
            // Another provider, or another login, is not given the saved password.
            Assert.False(Answer<SmsProviderTestResultDto>(await controller.TestConnectionAsync(new SmsProviderTestRequestDto { SmsProviderName = "otherhost", SmsLogin = @"CORP\admin", SmsPassword = mask })).Success);
            Assert.False(Answer<SmsProviderTestResultDto>(await controller.TestConnectionAsync(new SmsProviderTestRequestDto { SmsProviderName = "siteserver", SmsLogin = @"CORP\other", SmsPassword = mask })).Success);
        }

        [Fact]
        public async Task Notification_preview_writes_the_session_settings_and_the_tenant_test_texts_despite_a_missing_logo()
        {
            var tenantId = Guid.NewGuid().ToString();
            var settings = Path.Combine(UiNotificationHelper.CreateUiSettingsFolder().FullName, "UINotificationSettings-4242.xml");
            var texts = Path.Combine(Environment.CurrentDirectory, LOCALIZATION_FOLDER, $"{tenantId}.xml");
            var testCopy = Path.Combine(Environment.CurrentDirectory, "Test_NotificationLocalization.xml");
            try
            {
                Assert.IsType<OkResult>(await Controller().SaveNotificationLocalizationAsync("<Languages default=\"de\" />", tenantId));
                // A logo that is not there is logged; the preview is still readied.
                Assert.IsType<OkResult>(await Controller().PrepareNotificationPreviewAsync(new NotificationPreviewRequestDto
                {
                    SessionId = 4242, OrganizationName = "Example Org", CompanyLogoPath = Path.Combine(_dir, "missing.png"), TenantId = tenantId,
                    DeferPolicy = ScriptRunnerEnums.DeferPolicy.Count, DeferCount = 3
                }));

                var written = XDocument.Load(settings).Root;
                Assert.Equal("Notification", written.Element("InstallationMode").Value);
                Assert.Equal("Example Org", written.Element("OrganizationName").Value);
                Assert.Equal("3", written.Element("DeferCount").Value);
                Assert.Equal(File.ReadAllText(texts), File.ReadAllText(testCopy));
            }
            finally
            {
                File.Delete(settings);
                File.Delete(texts);
                File.Delete(testCopy);
            }
        }
    }
}
