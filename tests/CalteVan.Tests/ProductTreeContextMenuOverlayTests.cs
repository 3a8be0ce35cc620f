using System;
using System.IO;
using System.Reflection;
using AlroRex.Events;
using AlroRex.Repositories;
using AlroRex.Services;
using AlroRex.Services.ProductTree;
using CalteVan.Services;
using TordeNia;
using Xunit;
using static evlaDex.Shared.Enums.ScriptRunnerEnums;
using static PelbeFen.Enums;

namespace CalteVan.Tests
{
    /// <summary>
    /// The product tree's right-click actions keep their edits as the session's pending edits,
    /// which the tab saves with Apply; an action whose dialog changed nothing reports no changes.
    /// </summary>
    public class ProductTreeContextMenuOverlayTests
    {
        private static bool WriteProductOverlayIfChanged(Product product, ContextMenuActionContext context, Action<RightClickOptions> edit)
        {
            var method = typeof(ProductTreeContextMenuService).GetMethod("WriteProductOverlayIfChanged", BindingFlags.NonPublic | BindingFlags.Static);
            return (bool)method.Invoke(null, new object[] { product, context, edit });
        }

        [Fact]
        public void A_menu_edit_becomes_a_pending_edit_only_when_it_changes_the_options_in_force()
        {
            var product = new Product { ProductId = Guid.NewGuid(), RightClickOptions = new RightClickOptions { CustomName = "Acme" } };
            var overlay = new PendingRightClickOptionsOverlay();
            var context = new ContextMenuActionContext { ProductType = ProductType.ConfigMgrApp, Overlay = overlay };

            Assert.False(WriteProductOverlayIfChanged(product, context, rco => rco.CustomName = "Acme"));
            Assert.False(overlay.HasPendingEdits);
            Assert.False(context.HasChanges);

            Assert.True(WriteProductOverlayIfChanged(product, context, rco => rco.CustomName = "Acme Pilot"));
            Assert.True(overlay.TryGet(ProductType.ConfigMgrApp, null, product.ProductId.Value.ToString("D"), out var pending));
            Assert.Equal("Acme Pilot", pending.CustomName);
            Assert.Equal("Acme", product.RightClickOptions.CustomName);
            Assert.True(context.HasChanges);
        }

        [Fact]
        public void A_vendor_wide_blocking_process_policy_reaches_a_product_that_lists_only_processes_to_kill()
        {
            var context = new ContextMenuActionContext { ProductType = ProductType.ConfigMgrApp, Overlay = new PendingRightClickOptionsOverlay() };
            var policy = new BlockingProcessManagementPolicy { Policy = BlockingProcessMgmtPolicy.Kill };
            var dialog = new CalteVan.ViewModel.ConflictingProcess.ConflictingProcessOptionsViewModel(policy, null, null, null, false, ProductType.ConfigMgrApp, true, false, null);
            var product = new Product { ProductId = Guid.NewGuid(), KillProcessList = "setup.exe" };
            var service = System.Runtime.Serialization.FormatterServices.GetUninitializedObject(typeof(ProductTreeContextMenuService));

            typeof(ProductTreeContextMenuService).GetMethod("ApplyBlockingProcessPolicyToProduct", BindingFlags.NonPublic | BindingFlags.Instance)
                .Invoke(service, new object[] { product, dialog, context });

            Assert.True(context.Overlay.TryGet(ProductType.ConfigMgrApp, null, product.ProductId.Value.ToString("D"), out var pending));
            Assert.Equal(BlockingProcessMgmtPolicy.Kill, pending.BlockingProcessManagementPolicy.Policy);
        }

        [Fact]
        public void Showing_a_products_menu_applies_the_mcp_default_without_changing_the_stored_vendor_options()
        {
            string folder = Path.Combine(Path.GetTempPath(), "CalteVan.Tests." + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            try
            {
                var repository = new XmlCoreSettingsRepository(Path.Combine(folder, "Settings.xml"), "test-private-key", "test-salt-value", "0123456789abcdef");
                var settingsService = new CoreSettingsService(repository, new EventAggregator(), SettingsJobTests.Loggers, new TallaLin.Implementations.Registry(@"SOFTWARE\CalteVan.Tests"));
                var vendorOptions = new RightClickOptions();
                settingsService.GetCoreSettings().DefaultRightClickOptionsForSccm["Acme"] = vendorOptions;
                var factory = new ProductTreeContextMenuFactory(settingsService);
                typeof(ProductTreeContextMenuFactory).GetField("_currentProductType", BindingFlags.NonPublic | BindingFlags.Instance).SetValue(factory, ProductType.ConfigMgrApp);

                var shown = (RightClickOptions)typeof(ProductTreeContextMenuFactory).GetMethod("ResolveProductOptionsForDisplay", BindingFlags.NonPublic | BindingFlags.Instance)
                    .Invoke(factory, new object[] { new Product { VendorName = "Acme", McpDefaultEnabled = true } });

                Assert.Equal(BlockingProcessMgmtPolicy.Skip, shown.BlockingProcessManagementPolicy.Policy);
                Assert.Equal(BlockingProcessMgmtPolicy.None, vendorOptions.BlockingProcessManagementPolicy.Policy);
            }
            finally
            {
                try { Directory.Delete(folder, true); } catch (IOException) { }
            }
        }
    }
}
