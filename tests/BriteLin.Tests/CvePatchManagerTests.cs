using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using AlroRex.Services.Interfaces;
using BriteLin;
using Microsoft.UpdateServices.Administration;
using NSubstitute;
using TordeNia;
using TordeNia.Wsus;
using Xunit;

namespace BriteLin.Tests
{
    /// <summary>
    /// The CVE import wizard's matching: CVE IDs read from a CSV file are looked up in the updates the
    /// WSUS server holds and in the catalog, and named after the supported product they belong to.
    /// </summary>
    public class CvePatchManagerTests : IDisposable
    {
        private readonly string _csv = Path.GetTempFileName();

        public void Dispose() => File.Delete(_csv);

        private static SoftwareDistributionPackage Package(string title, params string[] cveIds)
        {
            var sdp = new SoftwareDistributionPackage { PackageId = Guid.NewGuid(), Title = title, VendorName = "Contoso" };
            sdp.ProductNames.Add("Contoso Viewer");
            sdp.CommonVulnerabilitiesIds.AddRange(cveIds);
            return sdp;
        }

        private static IWsusService Wsus(params SoftwareDistributionPackage[] published)
        {
            var wsus = Substitute.For<IWsusService>();
            wsus.GetAllLocallyPublishedUpdates("RallaTix").Returns(Task.FromResult(
                published.Select(p => new WsusUpdateDto { ID = p.PackageId, RevisionNumber = 1 }).ToList()));
            foreach (var p in published)
                wsus.GetSdpFromUpdate(p.PackageId, 1).Returns(Task.FromResult(p));
            return wsus;
        }

        private static List<Vendor> Vendors()
        {
            var vendor = new Vendor(Guid.NewGuid(), "Contoso");
            vendor.Products.Add(new Product(Guid.NewGuid(), vendor.VendorId, "Contoso Viewer", "Contoso Viewer%", ""));
            return new List<Vendor> { vendor };
        }

        [Fact]
        public void CsvIdsAreMatchedToPublishedCatalogAndUnknownPatches()
        {
            File.WriteAllLines(_csv, new[] { "id;note", "cve-2024-0001;published", "CVE-2024-0002, CVE-2024-0001", "CVE-2024-99999 unknown" });
            var published = Package("Contoso Viewer 1.0", "CVE-2024-0001");
            var inCatalog = Package("BaseInstallOnlyNotForUpdating_Contoso Viewer 2.0", " CVE-2024-0002 ");
            var alsoPublished = new SoftwareDistributionPackage { PackageId = published.PackageId, Title = "Contoso Viewer 1.0", VendorName = "Contoso" };
            alsoPublished.ProductNames.Add("Contoso Viewer");
            alsoPublished.CommonVulnerabilitiesIds.Add("CVE-2024-0001");

            var manager = new CvePatchManager(Wsus(published));
            CvePatchCollection patches = manager.GetPatches(_csv, new List<SoftwareDistributionPackage> { inCatalog, alsoPublished }, Vendors());

            Assert.Equal(new[] { "CVE-2024-0001", "CVE-2024-0002", "CVE-2024-99999" }, manager.CveIdList.OrderBy(i => i));
            CvePatch wsus = Assert.Single(patches, p => p.CveID == "CVE-2024-0001");
            Assert.Equal(CvePatch.PatchStatus.Published, wsus.Status);
            CvePatch catalog = Assert.Single(patches, p => p.CveID == "CVE-2024-0002");
            Assert.Equal(CvePatch.PatchStatus.Available, catalog.Status);
            Assert.Equal("Contoso Viewer 2.0", catalog.Title);
            Assert.Equal(Vendors()[0].Name, catalog.VendorName);
            Assert.Equal("Contoso Viewer", catalog.ProductName);
            Assert.NotEqual(Guid.Empty, catalog.ProductId);
            Assert.Equal(CvePatch.PatchStatus.Unavailable, Assert.Single(patches, p => p.CveID == "CVE-2024-99999").Status);
            Assert.Equal((3, 1, 1, 1), (patches.TotalPatchCount, patches.WsusPatchCount, patches.CatalogPatchCount, patches.UnknownPatchCount));
        }

        [Fact]
        public void SelectAllTouchesOnlyTheAvailableCatalogPatches()
        {
            File.WriteAllLines(_csv, new[] { "CVE-2024-0001", "CVE-2024-0002", "CVE-2024-0003" });
            var manager = new CvePatchManager(Wsus(Package("Contoso Viewer 1.0", "CVE-2024-0001")));
            CvePatchCollection patches = manager.GetPatches(_csv, new List<SoftwareDistributionPackage> { Package("Contoso Viewer 2.0", "CVE-2024-0002") }, Vendors());
            Assert.False(patches.IsImportAvailable);

            patches.SelectAll(CvePatch.PatchSource.Catalog, CvePatch.PatchStatus.Available);

            Assert.True(patches.IsImportAvailable);
            Assert.Equal(new[] { "CVE-2024-0002" }, patches.Where(p => p.IsSelected).Select(p => p.CveID));
            patches.UnselectAll(CvePatch.PatchSource.Catalog, CvePatch.PatchStatus.Available);
            Assert.False(patches.IsImportAvailable);
        }
    }
}
