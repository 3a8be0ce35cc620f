using AlroRex.ConfigApi.DTOs;

namespace AlroRex.Events
{
    public class CloudConfigUpdatedEvent
    {
        /// <summary>
        /// Default keeps CloudConfig non-null for subscribers.
        /// </summary>
        public CloudConfigUpdatedEvent()
        {
            CloudConfig = new CloudConfigDto();
        }
        /// <summary>
        /// Takes the given DTO as is; null is not replaced here.
        /// </summary>
        public CloudConfigUpdatedEvent(CloudConfigDto cloudConfigDto)
        {
            CloudConfig = cloudConfigDto;
        }

        public CloudConfigDto CloudConfig { get; }
    }
}
