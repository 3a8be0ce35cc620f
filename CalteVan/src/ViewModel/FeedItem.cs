using System;

namespace CalteVan.ViewModel
{
    /// <summary>One entry of a news feed (RSS item) shown on the General page.</summary>
    public class FeedItem
    {
        public string Title { get; set; }

        public string Link { get; set; }

        public string Summary { get; set; }

        public DateTime? Published { get; set; }

        /// <summary>"2 Mar 2026", or empty without a date.</summary>
        public string PublishedText => Published?.ToString("d MMM yyyy") ?? string.Empty;
    }
}
