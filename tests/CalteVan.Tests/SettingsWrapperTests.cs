using System.Collections.Generic;
using System.IO;
using System.Linq;
using AlroRex.Settings;
using CalteVan.Services.Validation;
using CalteVan.Wrapper;
using CalteVan.Wrapper.ConfigMgr;
using CalteVan.Wrapper.Intune;
using RallaTix_CsvFactory;
using TordeNia;
using TordeNia.ConfigMgr;
using TordeNia.Intune;
using Xunit;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>The settings screens' wrappers: what they write to the settings and which values they refuse.</summary>
    public class SettingsWrapperTests
    {
        private static List<string> Errors(NotifyDataErrorInfoBase wrapper, string property) =>
            (wrapper.GetErrors(property) as IEnumerable<string>)?.ToList() ?? new List<string>();

        [Fact]
        public void The_proxy_switches_are_saved_as_the_settings_proxy_method()
        {
            var wrapper = new AdvancedOptionsSettingWrapper(new CoreSettings());
            var saved = new CoreSettings();

            wrapper.UseProxySettings = true;
            wrapper.UseAuthentication = true;
            wrapper.ApplyTo(saved);
            Assert.Equal(ProxyMethods.ExpliciteProxyWithAuth, saved.ProxyMethod);

            // Turning authentication off keeps the proxy, without authentication.
            wrapper.UseAuthentication = false;
            wrapper.ApplyTo(saved);
            Assert.Equal(ProxyMethods.ExpliciteProxyWithoutAuth, saved.ProxyMethod);

            wrapper.UpdateFrom(new CoreSettings { ProxyMethod = ProxyMethods.NoProxy });
            Assert.True(wrapper.DontUseProxy);
            Assert.False(wrapper.UseProxySettings);
        }

        [Fact]
        public void An_authenticated_proxy_needs_a_login()
        {
            var wrapper = new AdvancedOptionsSettingWrapper(new CoreSettings());
            wrapper.UseProxySettings = true;
            wrapper.UseAuthentication = true;

            wrapper.ProxyLogin = "";
            Assert.Contains("Please verify the Proxy login.", Errors(wrapper, nameof(wrapper.ProxyLogin)));

            wrapper.ProxyLogin = "DOMAIN\\proxyuser";
            Assert.Empty(Errors(wrapper, nameof(wrapper.ProxyLogin)));
        }

        [Fact]
        public void Each_schedule_type_enables_its_own_pickers()
        {
            var wrapper = new SyncScheduleModelWrapper(new SyncScheduleModel());

            wrapper.ScheduleType = SyncScheduleType.Monthly;
            Assert.True(wrapper.IsMonthlySelected);
            Assert.True(wrapper.IsMonthlyDayPickerEnabled);

            wrapper.ScheduleType = SyncScheduleType.LastDayOfTheMonth;
            Assert.True(wrapper.IsMonthlySelected);
            Assert.False(wrapper.IsMonthlyDayPickerEnabled);

            wrapper.ScheduleType = SyncScheduleType.DayOfTheNthWeek;
            Assert.True(wrapper.IsDayOfWeekSelected);
            Assert.True(wrapper.IsWeekRankPickerEnabled);
            Assert.True(wrapper.IsDayOfWeekPickerEnabled);

            wrapper.ScheduleType = SyncScheduleType.LastWeekDayOfTheMonth;
            Assert.True(wrapper.IsDayOfWeekSelected);
            Assert.False(wrapper.IsWeekRankPickerEnabled);
            Assert.True(wrapper.IsDayOfWeekPickerEnabled);

            wrapper.ScheduleType = SyncScheduleType.Hourly;
            Assert.False(wrapper.IsTimePickerEnabled);
            Assert.True(wrapper.IsScheduleEnabled);
        }

        [Fact]
        public void A_webhook_needs_a_label_a_valid_url_and_a_notification_type()
        {
            var webhook = new NotificationWebhookWrapper(new NotificationWebhook(), new ValidationService());
            Assert.True(webhook.HasErrors);
            Assert.NotEmpty(Errors(webhook, nameof(webhook.Label)));
            Assert.NotEmpty(Errors(webhook, nameof(webhook.WebHook)));

            webhook.Label = "Team channel";
            webhook.WebHook = "not a url";
            Assert.Equal(new[] { "Please specify a valid URL (e.g., http://example.com)" }, Errors(webhook, nameof(webhook.WebHook)));

            webhook.WebHook = "https://hooks.example.com/services/T000";
            Assert.False(webhook.HasErrors);

            webhook.IncludeAlertNotifications = false;
            webhook.IncludeConfigMgrNotifications = false;
            webhook.IncludeIntuneAppNotifications = false;
            webhook.IncludeIntuneUpdateNotifications = false;
            webhook.IncludeUpdateNotifications = false;
            Assert.Equal(new[] { "Please enable at least one notification type" }, Errors(webhook, nameof(webhook.IncludeAlertNotifications)));

            webhook.IncludeUpdateNotifications = true;
            Assert.False(webhook.HasErrors);
        }

        [Fact]
        public void The_e_mail_report_needs_a_sender_recipients_and_server_only_while_it_is_on()
        {
            var smtp = new SmtpSettingsModelWrapper(new SmtpSettingsModel(), new ValidationService());
            smtp.LoadFrom(new SmtpSettingsModel
            {
                SendEmailReport = true,
                SmtpAuthMethod = SmtpAuthenticationMethod.Anonymous,
                SmtpSender = "alerts@contoso.com; ops@contoso.com",
                SmtpRecipients = "admins@contoso.com"
            });

            Assert.Equal(new[] { "Sender must be a single email address (found 2)" }, Errors(smtp, nameof(smtp.SmtpSender)));
            Assert.NotEmpty(Errors(smtp, nameof(smtp.SmtpServerName)));
            Assert.Empty(Errors(smtp, nameof(smtp.SmtpRecipients)));

            smtp.SendEmailReport = false;
            Assert.False(smtp.HasErrors);
        }

        [Fact]
        public void The_oauth_fields_are_required_again_when_the_existing_app_registration_is_turned_off()
        {
            var smtp = new SmtpSettingsModelWrapper(new SmtpSettingsModel(), new ValidationService());
            smtp.LoadFrom(new SmtpSettingsModel { SendEmailReport = true, SmtpAuthMethod = SmtpAuthenticationMethod.OAuth2 });
            Assert.NotEmpty(Errors(smtp, nameof(smtp.OAuthClientId)));

            smtp.UseExistingAppRegistration = true;
            Assert.Empty(Errors(smtp, nameof(smtp.OAuthClientId)));

            smtp.UseExistingAppRegistration = false;
            Assert.NotEmpty(Errors(smtp, nameof(smtp.OAuthClientId)));
            Assert.NotEmpty(Errors(smtp, nameof(smtp.OAuthTenantId)));
        }

        [Fact]
        public void A_tenant_sign_in_edit_reaches_the_settings_only_when_assigned_back()
        {
            var tenant = new Tenant { OrganizationName = "Contoso" };
            tenant.AuthenticationSettings.ApplicationId = "old-app";
            var settings = new CoreSettings();
            settings.IntuneTenants.Add(tenant);
            var options = new IntuneOptionsWrapper(settings, tenant.Id);

            var auth = options.TenantAuth;
            auth.ApplicationId = "11111111-2222-3333-4444-555555555555";
            Assert.Equal("old-app", tenant.AuthenticationSettings.ApplicationId);

            options.TenantAuth = auth;
            Assert.Equal("11111111-2222-3333-4444-555555555555", tenant.AuthenticationSettings.ApplicationId);

            var unknown = new IntuneOptionsWrapper(settings, System.Guid.NewGuid());
            Assert.Null(unknown.TenantAuth);
            unknown.TenantAuth = new TenantAuthWrapper(new TenantAuth { ApplicationId = "other" });
            Assert.Equal("11111111-2222-3333-4444-555555555555", tenant.AuthenticationSettings.ApplicationId);
        }

        [Fact]
        public void The_texts_the_settings_screens_show_ship_with_the_library()
        {
            var resources = new System.Resources.ResourceManager("CalteVan.Properties.Resources", typeof(ModelWrapper<>).Assembly);

            Assert.StartsWith("Unable to connect to the WSUS server", resources.GetString("Err_UnableToConnectToWsus"));
            Assert.EndsWith("Use", resources.GetString("OverPrivileged_Permission"));
        }

        [Fact]
        public void A_return_code_must_be_a_number_that_is_not_listed_twice()
        {
            var entry = new ReturnCodeWrapper(new ReturnCodeEntry(null, ReturnCodeType.Success)) { ValidationService = new ValidationService() };
            entry.ManagedReturnCodes.AddRange(new int?[] { 0, 3010 });

            entry.CodeText = "12ab";
            Assert.Null(entry.Code);
            Assert.Single(Errors(entry, nameof(entry.CodeText)));

            entry.ManagedReturnCodes.Add(3010);
            entry.CodeText = "3010";
            Assert.Equal(new[] { "Return code 3010 is duplicated" }, Errors(entry, nameof(entry.CodeText)));

            entry.CodeText = "1641";
            Assert.Equal(1641, entry.Code);
            Assert.False(entry.HasErrors);
        }

        [Fact]
        public void Signing_the_detection_scripts_needs_a_code_signing_certificate()
        {
            var options = new PublishingOptionsWrapper(new PublishingOptions());

            options.SignDetectionScripts = true;
            Assert.NotEmpty(Errors(options, nameof(options.CodeSigningCertificateThumbprint)));

            options.CodeSigningCertificateThumbprint = "A1B2C3D4E5F6";
            Assert.False(options.HasErrors);
            Assert.Equal("A1B2C3D4E5F6", options.Model.CodeSigningCertificateThumbprint);

            options.CodeSigningCertificateThumbprint = "";
            options.SignDetectionScripts = false;
            Assert.False(options.HasErrors);
        }

        [Fact]
        public void A_duplicate_application_is_shown_with_the_vendor_and_product_of_its_source_folder()
        {
            var entry = new DuplicatesEntryWrapper(new DuplicatesEntry
            {
                App = new ConfigMgrAppInfo { SourceFolder = @"\\server\Sources\velveren-Igor Pavlov\Apr_7_zip\1\Application" },
                Reason = ResolveReason.OrphanedApp,
                SuggestedAction = RemediationAction.Investigate
            });

            Assert.Equal("Igor Pavlov", entry.DisplayVendor);
            Assert.Equal("7_zip", entry.DisplayProduct);
            Assert.Equal("Manual investigation required", entry.ActionDescription);
        }

        [Fact]
        public void The_managed_application_export_writes_one_quoted_row_per_application()
        {
            var file = Path.Combine(Path.GetTempPath(), "CalteVanExport_" + System.Guid.NewGuid().ToString("N") + ".csv");
            try
            {
                CsvFactory.SaveCsvReport(file, new List<ExportedData>
                {
                    new ExportedData { IsSelected = true, Product = "Notepad++ \"x64\"", Vendor = "Don Ho", Count = 12 }
                });

                var lines = File.ReadAllLines(file);
                Assert.Equal("IsSelected,Product,Vendor,Count", lines[0]);
                Assert.Equal("\"True\",\"Notepad++ \"\"x64\"\"\",\"Don Ho\",\"12\"", lines[1]);
            }
            finally
            {
                File.Delete(file);
            }
        }
    }
}
