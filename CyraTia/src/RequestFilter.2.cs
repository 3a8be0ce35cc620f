/*
 * Declares the kinds of request filters and an interface exposing a filter's kind, string value
 * and emptiness.
 */
namespace CyraTia
{
    public enum FilterType
    {
        isOf,
        GroupType,
        OrderBy,
        Filter,
        Top,
        Select,
        Multicriteria
    }

    public interface IRequestFilter
    {
        bool IsEmpty { get; }
        FilterType Type { get; }
        string Value { get; set; }

        string ToString();
    }
}
