/*
 * Defines three picker options, each pairing a display name with a value: an integer week rank, a
 * security rating and an integer priority. ToString returns the name, so a list that shows items
 * as text displays it.
 */
using static PelbeFen.Enums;

namespace CalteVan.ViewModel {
    public class WeekRankItem
    {
        public string DisplayName { get; set; }
        public int Value { get; set; }

        public override string ToString()
        {
            return DisplayName;
        }
    }

    public class SeverityPriorityItem
    {
        public string DisplayName { get; set; }
        public WsusSecurityRating Value { get; set; }

        public override string ToString()
        {
            return DisplayName;
        }
    }

    public class CvePriorityItem
    {
        public string DisplayName { get; set; }
        public int Value { get; set; }

        public override string ToString()
        {
            return DisplayName;
        }
    }
}
