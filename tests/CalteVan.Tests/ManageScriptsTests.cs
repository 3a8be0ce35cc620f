using CalteVan.ViewModel;
using TordeNia;
using Xunit;

namespace CalteVan.Tests
{
    /// <summary>The scripts dialog, as the product tree's Manage Scripts and Predefined Scripts commands use it.</summary>
    public class ManageScriptsTests
    {
        private static Product ProductWithScripts() => new Product
        {
            Name = "Editor",
            RecommendedPreScriptPath = "close-editor.ps1",
            RightClickOptions = new RightClickOptions { PreCommand = "old-pre.ps1", PreCommandUninstall = "old-uninstall.ps1" }
        };

        [Fact]
        public void Ok_writes_what_the_mode_allows_uninstall_scripts_only_where_the_product_can_be_uninstalled()
        {
            // Predefined scripts: only the catalog's recommendation is accepted or declined, on the product.
            Product product = ProductWithScripts();
            var catalogOnly = new ManageScriptsViewModel(product, false, ScriptManagementMode.CatalogScriptsOnly) { PreCommand = "ignored.ps1" };
            catalogOnly.IsRecommendedPreScriptAccepted = false;
            catalogOnly.OkCommand.Execute(null);
            Assert.True(catalogOnly.DialogResult);
            Assert.False(product.IsRecommendedPreScriptAccepted);
            Assert.Equal("old-pre.ps1", product.RightClickOptions.PreCommand);

            // Custom scripts of a product that cannot be uninstalled: the uninstall script stays as it was.
            product = ProductWithScripts();
            var custom = new ManageScriptsViewModel(product, false, ScriptManagementMode.CustomScriptsOnly)
            {
                PreCommand = "pre.ps1",
                PreCommandArgument = "-Quiet",
                PreCommandUninstall = "new-uninstall.ps1",
                AbortOnPreScriptFail = true
            };
            custom.AdditionalFiles.Add(@"C:\Content\settings.ini");
            custom.IsRecommendedPreScriptAccepted = false;
            custom.OkCommand.Execute(null);
            Assert.Equal("pre.ps1", product.RightClickOptions.PreCommand);
            Assert.Equal("-Quiet", product.RightClickOptions.PreCommandArgument);
            Assert.True(product.RightClickOptions.AbortOnPreScriptFail);
            Assert.Equal(new[] { @"C:\Content\settings.ini" }, product.RightClickOptions.AdditionalFiles);
            Assert.Equal("old-uninstall.ps1", product.RightClickOptions.PreCommandUninstall);
            Assert.True(product.IsRecommendedPreScriptAccepted);

            // The configuration wizard writes into a configuration's options; there the uninstall script is taken over.
            var target = new RightClickOptions();
            var wizardTab = new ManageScriptsViewModel(ProductWithScripts(), true, ScriptManagementMode.All, messageDialogService: null)
            {
                PreCommandUninstall = "new-uninstall.ps1"
            };
            wizardTab.ApplySettingsToRightClickOptions(target);
            Assert.Equal("new-uninstall.ps1", target.PreCommandUninstall);
            Assert.Equal("old-pre.ps1", target.PreCommand);
        }
    }
}
