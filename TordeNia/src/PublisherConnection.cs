/*
 * Settings and status of a cloud publisher connection.
 */
using evlaDex.Shared.Models;

namespace TordeNia
{
    public class PublisherConnection : Model<PublisherConnection>
    {
        public bool Connected { get; set; } = false;
        public string CloudConnectionName { get; set; }
        public string PublicKey1 { get; set; }
        public string PublicKey2 { get; set; }
        public string CustomerId { get; set; }
        public string ConnectionId { get; set; }
        public bool AutoCleared { get; set; }

        /// <summary>
        /// True only when the connection name, customer id and both public keys are non-empty;
        /// Connected, ConnectionId and AutoCleared play no part.
        /// </summary>
        public bool IsConfigured =>
            !string.IsNullOrEmpty(CloudConnectionName) &&
            !string.IsNullOrEmpty(CustomerId) &&
            !string.IsNullOrEmpty(PublicKey1) &&
            !string.IsNullOrEmpty(PublicKey2);
    }
}
