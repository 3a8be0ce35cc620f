/*
 * Declares a query filter with a kind, an editable value, an emptiness flag and a string form.
 */
namespace AlroRex.Intune
{
    public interface IRequestFilter
    {
        bool IsEmpty { get; }
        FilterType Type { get; }
        string Value { get; set; }

        string ToString();
    }
}
