using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using AlroRex.Settings;
using TordeNia;
using TordeNia.ConfigMgr;
using VelbeMex.Wrapper;
using Xunit;
using static PelbeFen.Enums;
using InstallationBehavior = evlaDex.Shared.Enums.ScriptRunnerEnums.InstallationBehavior;

namespace VelbeMex.Tests
{
    /// <summary>
    /// The rules the ConfigMgr dialogs of VelbeMex rest on: the user experience combinations, the database
    /// scan's connection checks, and the scan rows over the core's managed applications.
    /// </summary>
    public class WrapperRulesTests
    {
        private static List<string> Errors(INotifyDataErrorInfo wrapper, string property) =>
            (wrapper.GetErrors(property) ?? new string[0]).Cast<string>().ToList();

        [Fact]
        public void PerUserInstallRequiresALoggedOnUserAndLocksInteraction()
        {
            var ux = new UserExperienceWrapper(new UserExperience { LogonRequirement = LogonRequirement.NoUserLoggedOn, InstallationBehavior = InstallationBehavior.System });

            ux.InstallationBehavior = InstallationBehavior.User;

            Assert.Equal(LogonRequirement.OnlyLoggedOn, ux.LogonRequirement);
            Assert.True(ux.AllowUserInteraction);
            Assert.False(ux.CanEditLogonRequirement);
            Assert.False(ux.CanEditUserInteraction);
            ux.InheritLogonRequirement = false;
            Assert.Equal(new[] { "You must inherit Logon Requirement if a User based install is selected" }, Errors(ux, nameof(ux.InheritLogonRequirement)));
        }

        [Fact]
        public void InheritingTheInstallUnderAPerUserInstallInheritsLogonAndInteractionToo()
        {
            var ux = new UserExperienceWrapper(new UserExperience { InstallationBehavior = InstallationBehavior.System });
            ux.InstallationBehavior = InstallationBehavior.User;

            ux.InheritInstallationBehavior = false;
            ux.InheritInstallationBehavior = true;

            Assert.True(ux.InheritLogonRequirement);
            Assert.True(ux.InheritAllowUserInteraction);
            Assert.False(ux.HasErrors);
        }

        [Fact]
        public void NoUserLoggedOnIsRefusedForSystemOrUserInstallAndSwitchedWhenTheInstallChanges()
        {
            var ux = new UserExperienceWrapper(new UserExperience { InstallationBehavior = InstallationBehavior.Any });

            ux.LogonRequirement = LogonRequirement.NoUserLoggedOn;
            Assert.Equal(new[] { "Not a valid User Experience configuration" }, Errors(ux, nameof(ux.LogonRequirement)));
            Assert.True(ux.HasErrors);

            ux.InstallationBehavior = InstallationBehavior.Any;
            Assert.Equal(LogonRequirement.LoggedOnOrOff, ux.LogonRequirement);
            Assert.False(ux.AllowUserInteraction);
            Assert.Empty(Errors(ux, nameof(ux.LogonRequirement)));
        }

        [Fact]
        public void RuntimesAreKeptWithinTheirLimits()
        {
            var ux = new UserExperienceWrapper(new UserExperience());

            ux.MaxRuntime = 14;
            ux.EstimatedRuntime = 721;
            Assert.Equal(new[] { "Max Runtime must be between 15 and 720 minutes" }, Errors(ux, nameof(ux.MaxRuntime)));
            Assert.Equal(new[] { "Estimated Runtime must be between 0 and 720 minutes" }, Errors(ux, nameof(ux.EstimatedRuntime)));

            ux.MaxRuntime = 720;
            ux.EstimatedRuntime = 0;
            Assert.False(ux.HasErrors);
        }

        [Fact]
        public void SqlAccountNeedsUserAndPasswordUntilTheCurrentUserIsChosen()
        {
            var settings = new DbScanSettingWrapper(new CoreSettings { ScanSccmServerName = "cm01", ScanSccmDatabaseName = "CM_ABC" });

            settings.ScanSccmConnectionMethod = ScanSccmAuthMethod.SqlUser;
            Assert.Equal(new[] { "Please provide a SQL username" }, Errors(settings, nameof(settings.ScanSccmUsername)));
            Assert.Equal(new[] { "Please provide a SQL password" }, Errors(settings, nameof(settings.ScanSccmPassword)));

            settings.ScanSccmConnectionMethod = ScanSccmAuthMethod.CurrentUser;
            Assert.False(settings.HasErrors);

            settings.ScanSccmServerName = " ";
            Assert.Equal(new[] { "Please provide the name of the ConfigMgr DB server." }, Errors(settings, nameof(settings.ScanSccmServerName)));
        }

        [Fact]
        public void AScanRowEnablesTheProductOfTheManagedApplication()
        {
            var app = new ManagedApp { ApplicationName = "Contoso Viewer", IsSelected = true };
            var row = new ConfigMgrManagedAppWrapper(app);
            var changed = new List<string>();
            row.PropertyChanged += (s, e) => changed.Add(e.PropertyName);

            Assert.True(row.IsAlreadyEnabled);
            row.IsAlreadyEnabled = false;

            Assert.False(app.IsSelected);
            Assert.Contains(nameof(row.IsAlreadyEnabled), changed);
        }
    }
}
