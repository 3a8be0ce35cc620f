/*
 * Carries one update's identifier, title, vendor, classification, content flag and status as
 * string properties with no defaults.
 */
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class ExtractWsusUpdate : Model<ExtractWsusUpdate>
    {
        public string Classification { get; set; }
        public string HasContent { get; set; }
        public string Status { get; set; }
        public string Title { get; set; }
        public string UpdateId { get; set; }
        public string Vendor { get; set; }
    }
}
