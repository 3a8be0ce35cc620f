using AlroRex.Factories;
using CalteVan.UIResources;
using velveren.Logger.Extensions;
using System;
using System.Collections.ObjectModel;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Windows.Input;
using System.Xml.Linq;

namespace CalteVan.ViewModel
{
    public class LatestInformationViewModel : ViewModelBase
    {
        private const string CatalogFeedUrl = "https://publisher.example/catalog-release/feed/";
        private const string BlogFeedUrl = "https://publisher.example/blog/feed/";
        private const string LearningHubFeedUrl = "https://publisher.example/learning-hub/feed/";
        private const string KbFeedUrl = "https://publisher.example/kb/feed/";

        private static readonly HttpClient _httpClient = CreateHttpClient();

        private static HttpClient CreateHttpClient()
        {
            try
            {
                // Ensure TLS 1.2 is available on older OS defaults.
                ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
            }
            catch
            {
                // If the OS blocks this, we still proceed (will fail later with offline/timeout).
            }

            var client = new HttpClient
            {
                Timeout = TimeSpan.FromSeconds(15)
            };

            // Some sites or proxies behave differently without a UA.
            client.DefaultRequestHeaders.TryAddWithoutValidation("User-Agent", "RallaTix-Publisher (Settings UI)");
            return client;
        }

        public LatestInformationViewModel(ILoggerFactory loggerFactory = null) : base(loggerFactory)
        {
            NewProductsTop2 = new ObservableCollection<FeedItem>();
            LatestNewsTop2 = new ObservableCollection<FeedItem>();
            LearningHubTop2 = new ObservableCollection<FeedItem>();
            KbArticlesTop2 = new ObservableCollection<FeedItem>();

            OpenLinkCommand = new DelegateCommand<string>(OpenLink, CanOpenLink);
        }

        public ObservableCollection<FeedItem> NewProductsTop2 { get; }
        public ObservableCollection<FeedItem> LatestNewsTop2 { get; }
        public ObservableCollection<FeedItem> LearningHubTop2 { get; }
        public ObservableCollection<FeedItem> KbArticlesTop2 { get; }

        public bool IsDebugBuild
        {
            get
            {
#if DEBUG
                return true;
#else
                return false;
#endif
            }
        }

        public ICommand OpenLinkCommand { get; }

        public async Task LoadAsync()
        {
            if (IsLoading) return;

            try
            {
                IsLoading = true;

                var catalogTask = FetchFeedAsync(CatalogFeedUrl, 8);
                var blogTask = FetchFeedAsync(BlogFeedUrl, 3);
                var learningHubTask = FetchFeedAsync(LearningHubFeedUrl, 2);
                var kbTask = FetchFeedAsync(KbFeedUrl, 2);

                await Task.WhenAll(catalogTask, blogTask, learningHubTask, kbTask).ConfigureAwait(false);

                var catalogItems = catalogTask.Result;
                var blogItems = blogTask.Result;
                var learningHubItems = learningHubTask.Result;
                var kbItems = kbTask.Result;

                // Update the bound collections on the UI thread.
                InvokeOnUIThread(() =>
                {
                    NewProductsTop2.Clear();
                    foreach (var item in catalogItems.Take(2)) NewProductsTop2.Add(item);

                    LatestNewsTop2.Clear();
                    foreach (var item in blogItems.Take(2)) LatestNewsTop2.Add(item);

                    LearningHubTop2.Clear();
                    foreach (var item in learningHubItems.Take(2)) LearningHubTop2.Add(item);

                    KbArticlesTop2.Clear();
                    foreach (var item in kbItems.Take(2)) KbArticlesTop2.Add(item);
                });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while loading latest information", ex);
            }
            finally
            {
                IsLoading = false;
            }
        }

        private async Task<System.Collections.Generic.List<FeedItem>> FetchFeedAsync(string url, int maxItems)
        {
            try
            {
                var xml = await _httpClient.GetStringAsync(url).ConfigureAwait(false);
                return ParseRss(xml, maxItems);
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while fetching RSS feed '{url}'", ex);
                return new System.Collections.Generic.List<FeedItem>();
            }
        }

        private System.Collections.Generic.List<FeedItem> ParseRss(string xml, int maxItems)
        {
            var items = new System.Collections.Generic.List<FeedItem>();
            try
            {
                var doc = XDocument.Parse(xml);
                XNamespace contentNs = "http://purl.org/rss/1.0/modules/content/";

                var entries = doc.Descendants("item");
                foreach (var entry in entries)
                {
                    var title = (string)entry.Element("title");
                    var link = (string)entry.Element("link");
                    var description = (string)entry.Element("description");
                    var pubDate = (string)entry.Element("pubDate");

                    var feed = new FeedItem
                    {
                        Title = title,
                        Link = link,
                        Summary = StripHtml(description),
                        Published = ParseDate(pubDate)
                    };

                    if (!string.IsNullOrWhiteSpace(feed.Title))
                        items.Add(feed);

                    if (items.Count >= maxItems) break;
                }
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException("while parsing RSS feed", ex);
            }

            return items;
        }

        private static DateTime? ParseDate(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return null;
            if (!DateTimeOffset.TryParse(value, CultureInfo.InvariantCulture, DateTimeStyles.AssumeUniversal, out var parsed))
                return null;
            return parsed.UtcDateTime;
        }

        private static string StripHtml(string value)
        {
            if (string.IsNullOrWhiteSpace(value)) return string.Empty;
            var withoutTags = Regex.Replace(value, "<.*?>", string.Empty);
            var decoded = WebUtility.HtmlDecode(withoutTags).Trim();
            if (decoded.Length > 200)
                decoded = decoded.Substring(0, 200).TrimEnd() + "…";
            return decoded;
        }

        private bool CanOpenLink(string url)
        {
            return !string.IsNullOrWhiteSpace(url);
        }

        private void OpenLink(string url)
        {
            if (string.IsNullOrWhiteSpace(url)) return;
            try
            {
                if (!Uri.TryCreate(url.Trim(), UriKind.Absolute, out var uri) ||
                    (uri.Scheme != Uri.UriSchemeHttp && uri.Scheme != Uri.UriSchemeHttps))
                {
                    _uiLogger?.LogInformation($"Ignoring link with unsupported scheme '{url}'.");
                    return;
                }

                System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo
                {
                    FileName = uri.AbsoluteUri,
                    UseShellExecute = true
                });
            }
            catch (Exception ex)
            {
                _uiLogger?.LogException($"while opening link '{url}'", ex);
            }
        }
    }
}
