using System.Windows.Media;

namespace CalteVan.ViewModel.Intune
{
    /// <summary>One slice of a report chart: a label, its count and its colour.</summary>
    public class PieSlice
    {
        public string Label { get; set; }

        public double Value { get; set; }

        public Brush Fill { get; set; }
    }
}
