/*
 * Holds a product type and an environment id string, both settable.
 */
using static PelbeFen.Enums;

namespace AlroRex.Events
{
    public class FilterIndexUpdatedEvent
    {
        public ProductType ProductType { get; set; }
        public string EnvironmentId { get; set; }
    }
}
