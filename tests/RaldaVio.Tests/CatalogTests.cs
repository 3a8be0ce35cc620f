using System;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Threading.Tasks;
using AlroRex;
using AlroRex.Net;
using Microsoft.Deployment.Compression.Cab;
using Microsoft.UpdateServices.Administration;
using RaldaVio;
using TordeNia;
using Xunit;

namespace RaldaVio.Tests
{
    public class CatalogTests : IDisposable
    {
        private static readonly Guid Reader10 = Guid.NewGuid();
        private static readonly Guid Reader11 = Guid.NewGuid();
        private readonly string _folder = Path.Combine(Path.GetTempPath(), "RaldaVio.Tests", Guid.NewGuid().ToString("N"));
        private readonly HttpListener _server = new HttpListener();

        private static string Sdp(Guid id, string title, string state = "Published", string classification = "Update", Guid? supersedes = null) =>
            $"<smc:SoftwareDistributionPackage PackageId=\"{id}\" PublicationState=\"{state}\">" +
            $"<sdp:Title>{title}</sdp:Title>" +
            (supersedes == null ? "" : $"<sdp:SupersededPackage>{supersedes}</sdp:SupersededPackage>") +
            $"<sdp:UpdateSpecificData UpdateClassification=\"{classification}\" /></smc:SoftwareDistributionPackage>";

        private static readonly string CatalogXml =
            "<smc:SystemsManagementCatalog xmlns:smc=\"http://schemas.microsoft.com/sms/2005/04/CorporatePublishing/SystemsManagementCatalog.xsd\"" +
            " xmlns:sdp=\"http://schemas.microsoft.com/wsus/2005/04/CorporatePublishing/SoftwareDistributionPackage.xsd\">" +
            Sdp(Reader10, "Foo Reader 10") +
            Sdp(Reader11, "Foo Reader 11", supersedes: Reader10) +
            Sdp(Guid.NewGuid(), "Foo Reader 9", state: "Expired") +
            Sdp(Guid.NewGuid(), "Foo Reader Windows Patch", classification: "Microsoft") +
            "</smc:SystemsManagementCatalog>";

        public CatalogTests()
        {
            Directory.CreateDirectory(_folder);
        }

        public void Dispose()
        {
            _server.Close();
            Directory.Delete(_folder, true);
        }

        private Catalog DownloadedCatalog()
        {
            // The published catalog: a cabinet holding RallaTix.xml, fetched by the program's own downloader.
            string source = Path.Combine(_folder, "source");
            Directory.CreateDirectory(source);
            File.WriteAllText(Path.Combine(source, "RallaTix.xml"), CatalogXml);
            string cab = Path.Combine(source, "Catalog.cab");
            new CabInfo(cab).PackFiles(source, new[] { "RallaTix.xml" }, new[] { "RallaTix.xml" });

            var downloader = new DownloadManager(null, null, null, "RaldaVio.Tests", 30000);
            var catalog = new Catalog(_folder, Serve(cab), new Validator(), downloader, string.Empty, true);
            catalog.Download();
            return catalog;
        }

        // A local web server that answers every request with the file.
        private Uri Serve(string file)
        {
            if (!_server.IsListening)
            {
                var probe = new TcpListener(IPAddress.Loopback, 0);
                probe.Start();
                int port = ((IPEndPoint)probe.LocalEndpoint).Port;
                probe.Stop();
                _server.Prefixes.Add($"http://127.0.0.1:{port}/");
                _server.Start();
                Task.Run(async () =>
                {
                    while (_server.IsListening)
                    {
                        HttpListenerContext context = await _server.GetContextAsync();
                        byte[] body = File.ReadAllBytes(file);
                        context.Response.OutputStream.Write(body, 0, body.Length);
                        context.Response.Close();
                    }
                });
            }
            return new Uri(_server.Prefixes.First() + "Catalog.cab");
        }

        private static SearchPattern Pattern(string include, bool excluded = false) =>
            new SearchPattern { Include = include, Vendor = "Foo", ExcludedFromAutoEnroll = excluded };

        [Fact]
        public void A_trusted_catalog_is_downloaded_extracted_and_parsed()
        {
            Catalog catalog = DownloadedCatalog();

            Assert.False(catalog.IsExpired);
            Assert.True(catalog.IsTrusted());
            catalog.Extract();
            catalog.CreateSingleSdpListFromXmlCatalog();

            Assert.Equal(new[] { "Foo Reader 10", "Foo Reader 11", "Foo Reader 9", "Foo Reader Windows Patch" },
                catalog.SdpForAllTarget.Select(s => s.Title).OrderBy(t => t));
        }

        [Fact]
        public void Packages_are_selected_by_pattern_state_classification_and_supersedence()
        {
            Catalog catalog = DownloadedCatalog();
            catalog.Extract();
            catalog.Parse();

            // Installable: published only, and a package superseded by another match is dropped.
            var installable = catalog.GetInstallableApplications(catalog.SdpForSccmApplications, new[] { Pattern("Foo Reader%") }.ToList());
            Assert.Equal(new[] { "Foo Reader 11", "Foo Reader Windows Patch" }, installable.Select(p => p.Sdp.Title).OrderBy(t => t));

            // Updatable: expired packages stay, Microsoft updates are skipped, the first pattern claims a package
            // and an excluded pattern claims nothing.
            var first = Pattern("Foo Reader 1%");
            var updatable = catalog.GetUpdatableApplications(catalog.SdpForWsus,
                new[] { Pattern("%", excluded: true), first, Pattern("Foo Reader%") }.ToList());
            Assert.Equal(new[] { "Foo Reader 10", "Foo Reader 11", "Foo Reader 9" }, updatable.Select(p => p.Sdp.Title).OrderBy(t => t));
            Assert.All(updatable.Where(p => p.Sdp.Title != "Foo Reader 9"), p => Assert.Same(first, p.MatchingSearchPattern));
        }

        private sealed class Validator : ICertificateValidationManager
        {
            public void ConfigureCertPinning()
            {
            }

            public bool ValidateFileSignature(string filePath) => File.Exists(filePath);
        }
    }
}
