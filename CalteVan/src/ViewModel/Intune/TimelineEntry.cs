/*
 * One timeline bucket: a period label, its count and its bar width.
 */
namespace CalteVan.ViewModel.Intune
{
    public class TimelineEntry
    {
        public string Period { get; set; }
        public int Count { get; set; }
        public double BarWidth { get; set; }
    }
}
