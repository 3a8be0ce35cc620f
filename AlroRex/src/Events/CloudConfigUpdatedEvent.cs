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
        /// A null DTO is replaced by an empty one, which reads as not configured, so
        /// CloudConfig stays non-null for subscribers here too.
        /// </summary>
        public CloudConfigUpdatedEvent(CloudConfigDto cloudConfigDto)
        {
            CloudConfig = cloudConfigDto ?? new CloudConfigDto();
        }

        public CloudConfigDto CloudConfig { get; }
    }
}
