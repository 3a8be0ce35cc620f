using System.Linq;
using System.Threading.Tasks;
using CalteVan.Models.Badges;
using CalteVan.Wrapper;
using TordeNia;
using Xunit;

namespace CalteVan.Tests
{
    /// <summary>
    /// The product tree's check boxes and text filter, and the badges of a product card. The tree runs on a pool
    /// thread, where the wrappers filter their products without WPF's collection views.
    /// </summary>
    public class ProductTreeAndBadgeTests
    {
        private static (AllVendorsWrapper All, VendorWrapper Mozilla, VendorWrapper Notepad) BuildTree()
        {
            var all = new AllVendorsWrapper(new AllVendors());
            VendorWrapper Vendor(string name, params string[] products)
            {
                var vendor = new VendorWrapper(new Vendor { Name = name }) { AllVendors = all };
                foreach (var product in products)
                    vendor.Products.Add(new ProductWrapper(new Product { Name = product }, vendor, false));
                all.Vendors.Add(vendor);
                return vendor;
            }

            return (all, Vendor("Mozilla", "Firefox", "Firefox ESR", "Thunderbird"), Vendor("Don Ho", "Notepad++"));
        }

        [Fact]
        public Task Checking_a_vendor_selects_its_products_and_leaves_the_root_mixed() => Task.Run(() =>
        {
            var (all, mozilla, notepad) = BuildTree();

            mozilla.Selected = true;

            Assert.All(mozilla.Products, p => Assert.True(p.Model.Enabled));
            Assert.False(notepad.Products.Single().Model.Enabled);
            Assert.Null(all.Selected);

            notepad.Products.Single().Selected = true;
            Assert.True(notepad.Selected);
            Assert.True(all.Selected);

            all.Selected = false;
            Assert.All(all.Vendors.SelectMany(v => v.Products), p => Assert.False(p.Model.Enabled));
        });

        [Fact]
        public Task A_vendor_check_box_changes_only_the_products_its_text_filter_shows() => Task.Run(() =>
        {
            var (all, mozilla, _) = BuildTree();

            mozilla.FilterText = "firefox";
            Assert.True(mozilla.HasVisibleProducts);
            mozilla.Selected = true;

            Assert.Equal(new[] { "Firefox", "Firefox ESR" }, mozilla.Products.Where(p => p.Model.Enabled).Select(p => p.Name));

            mozilla.FilterText = "no such product";
            Assert.False(mozilla.HasVisibleProducts);
        });

        [Fact]
        public Task A_product_can_veto_the_selection_of_one_of_its_configurations() => Task.Run(() =>
        {
            var model = new Product { Name = "Google Chrome" };
            var configuration = new ProductConfiguration("Enterprise x64") { Enabled = false };
            model.AdditionalConfigurations.Add(configuration);
            var (_, mozilla, _) = BuildTree();
            var product = new ProductWrapper(model, mozilla, false, allowMultipleConfigurations: true);
            var row = product.Configurations.Single();

            product.SelectionChanging += (_, e) => e.Cancel = true;
            row.Selected = true;
            Assert.False(row.Selected);
            Assert.False(configuration.Enabled);

            product.SelectionChanging += (_, e) => e.Cancel = false;
            row.Selected = true;
            Assert.True(configuration.Enabled);
        });

        [Fact]
        public void A_product_card_shows_its_badges_in_catalogue_order_and_drops_one_whose_state_clears()
        {
            var model = new Product { Name = "7-Zip", IsExpired = true, Coexists = true };
            var product = new ProductWrapper(model, null, false);

            Assert.Equal(new[] { ProductBadgeCatalog.CoexistsBadge, ProductBadgeCatalog.ExpiredBadge }, product.Badges);

            model.IsExpired = false;
            product.NotifyIsExpiredChanged();
            Assert.Equal(new[] { ProductBadgeCatalog.CoexistsBadge }, product.Badges);
        }
    }
}
