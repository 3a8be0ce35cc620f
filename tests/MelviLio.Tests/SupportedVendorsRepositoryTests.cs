using System;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using AlroRex.Cloud.Api.AppCat;
using AlroRex.ConfigApi.Client.Interfaces;
using AlroRex.Factories;
using MelviLio;
using TordeNia;
using Xunit;

namespace MelviLio.Tests
{
    public class SupportedVendorsRepositoryTests
    {
        private const string Xml =
            "<SupportedProducts>" +
            "<Vendor name=\"Zeta\"><Product name=\"Zeta Tool\"><Capability>UpdateAndInstall</Capability></Product></Vendor>" +
            "<Vendor name=\"Acme\">" +
            "<Product name=\"Acme Viewer\"><Capability>Update</Capability></Product>" +
            "<Product name=\"Acme Installer\"><Capability>Install</Capability></Product>" +
            "</Vendor>" +
            "<Vendor name=\"Empty\"><Product name=\"Only Install\"><Capability>Install</Capability></Product></Vendor>" +
            "</SupportedProducts>";

        private static Task<SupportedVendorCollection> Load(Func<Task<SupportedProducts>> answer) =>
            new SupportedVendorsRepository(new Client(answer), new VelverenVendorFactory()).GetSupportedVendors(Product.Capabilities.Update, false);

        private static string Base64(string text) => Convert.ToBase64String(Encoding.UTF8.GetBytes(text));

        [Fact]
        public async Task The_cloud_list_gives_the_vendors_and_products_for_the_capability()
        {
            var vendors = await Load(() => Task.FromResult(new SupportedProducts { SupportedProductXml = Base64(Xml) }));

            // Sorted by name; a vendor without a product for the capability is left out.
            Assert.Equal(new[] { "Acme", "Zeta" }, vendors.Select(v => v.Name));
            Assert.Equal(new[] { "Acme Viewer" }, vendors[0].Products.Select(p => p.Name));
            Assert.Equal("Acme", vendors[0].Products[0].VendorName);
        }

        [Fact]
        public async Task A_failed_or_unreadable_answer_gives_no_vendors()
        {
            Assert.Empty(await Load(() => Task.FromException<SupportedProducts>(new InvalidOperationException("offline"))));
            Assert.Empty(await Load(() => Task.FromResult(new SupportedProducts { SupportedProductXml = Base64("<broken") })));
        }

        private sealed class Client : ISupportedProductsClient
        {
            private readonly Func<Task<SupportedProducts>> _answer;

            public Client(Func<Task<SupportedProducts>> answer)
            {
                _answer = answer;
            }

            public Task<SupportedProducts> GetSupportedProductsAsync() => _answer();

            public Task<SupportedProducts> GetWinGetSupportedProductsAsync() => throw new NotSupportedException();

            public Task<byte[]> GetCustomProductIconAsync(string fileName) => throw new NotSupportedException();

            public Task<byte[]> GetCatalogIconAsync(string iconUrl) => throw new NotSupportedException();
        }
    }
}
