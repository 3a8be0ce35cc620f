/*
 * Declares an empty class with no members, so it carries no data.
 */
namespace AlroRex.Events
{
    public class ArmEnabledEvent
    {
    }
}
