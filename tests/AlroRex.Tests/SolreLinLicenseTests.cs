using System;
using System.Linq;
using System.Net;
using System.Threading;
using System.Threading.Tasks;
using AlroRex.Net;
using SolreLin;
using TallaLin.Implementations;
using Xunit;
using static PelbeFen.Enums;
using FailedReasons = SolreLin.License.FailedReasons;

namespace AlroRex.Tests
{
    // SolreLin: the licence and feature rules as they stand.
    public class SolreLinLicenseTests
    {
        private const string Key = "0123456789abcdef0123";

        private sealed class RefusingDownloader : IDownloader
        {
            public Uri Asked { get; private set; }
            public string DownloadString(Uri url) { Asked = url; throw new WebException("refused"); }
            public void DownloadFile(Uri url, string path) => throw new NotSupportedException();
            public Task DownloadFileAsync(Uri catalogUrl, string fullName, IProgress<int> progress = null, CancellationToken cancellationToken = default) => throw new NotSupportedException();
            public void DownloadFile(PayloadFile payload) => throw new NotSupportedException();
            public DownloadJob RetrieveFile(PayloadFile payloadFile) => throw new NotSupportedException();
            public Task<string> DownloadStringAsync(Uri url, IProgress<int> progress = null, CancellationToken cancellationToken = default) => throw new NotSupportedException();
            public void Dispose() { }
        }

        [Fact]
        public void LicenseFactory_AsksTheServerForTheKey_AndAnUnansweredKeyIsNotLicensed()
        {
            var downloader = new RefusingDownloader();
            var license = new LicenseFactory(downloader).GetLicense(Key);

            Assert.Equal(License.PaidCatalogUrl + "?id=" + Key + "&getalldetails", downloader.Asked.OriginalString);
            Assert.False(license.IsActive);
            Assert.Equal(FailedReasons.Invalid_ID | FailedReasons.Not_Subscribed | FailedReasons.Expired, license.FailedReason);
            Assert.Equal("Invalid license ID", license.GetStatusDescription());

            Assert.Equal(FailedReasons.NoUrl, new LicenseFactory(downloader).GetLicense("").FailedReason);
        }

        [Fact]
        public void License_ReadsTheServerAnswer_IntoLevelStateAndCompoundFailure()
        {
            var active = new License(Key, "subscription=Professional<br>company=Contoso<br>isactive=1<br>isvalid=1<br>type=NFR<br>enddate=2099-01-31");
            Assert.Equal(FeatureLevel.Professional, active.SubscriptionLevel);
            Assert.Equal(FailedReasons.None, active.FailedReason);
            Assert.Equal(new DateTime(2099, 1, 31), active.ExpirationDate);
            Assert.True(active.IsSubjectToDeviceCountLimitation);
            Assert.Equal(new Uri(License.PaidCatalogUrl + "?id=" + Key), active.GetDownloadUrl());

            var lapsed = new License(Key, "subscription=PublishingNone<BR>isactive=0<br>issuspended=1");
            Assert.Equal(FailedReasons.Not_Subscribed | FailedReasons.Expired | FailedReasons.Suspended, lapsed.FailedReason);

            var trial = new License(License.TRIAL_MODE_ACTIVATED, null);
            Assert.Equal(FeatureLevel.PublishingProfessional, trial.SubscriptionLevel);
            Assert.Equal(new Uri(License.TRIAL_CATALOG_URL), trial.GetDownloadUrl());

            Assert.True(License.IsCatalogURL("https://api.vendor.example/subscriber_download.php?id=" + Key));
            Assert.False(License.IsCatalogURL("https://api.vendor.example/subscriber_download.php?id=" + Key + "0"));
        }

        [Fact]
        public void FeatureManager_GrantsByLevel_AndMultitenancyNeedsTheRegistryValueBelowIntuneLevels()
        {
            var registry = new Registry(@"SOFTWARE\AlroRex.Tests.SolreLin");
            registry.DeleteRegistryValue("IntuneMultitenancy");

            var trial = new FeatureManager(new License(), registry);
            Assert.True(trial.AllowWsusPublishing && trial.AllowSccmPublishing && trial.AllowIntunePublishing);
            Assert.False(trial.AllowCustomProducts);

            var professional = new FeatureManager(new License(Key, "subscription=Professional<br>isactive=1<br>isvalid=1"), registry);
            Assert.True(professional.AllowCustomProducts);
            Assert.False(professional.AllowIntuneMultitenancy);
            registry.SetRegistryValue("IntuneMultitenancy", "1");
            try
            {
                Assert.True(professional.AllowIntuneMultitenancy);
                var status = professional.GetFeatureStatus().ToDictionary(t => t.Item1, t => t.Item2);
                Assert.True(status["intunemultitenancy"]);
                Assert.True(status["allowwsuspublishing"]);
            }
            finally
            {
                registry.DeleteRegistryValue("IntuneMultitenancy");
            }
        }
    }
}
