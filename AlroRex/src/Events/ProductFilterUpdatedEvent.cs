/*
 * Declares an empty class with no members, so it carries no data.
 */
using static PelbeFen.Enums;

namespace AlroRex.Events
{
    public class ProductFilterUpdatedEvent
    {
    }
}
