using System;
using Newtonsoft.Json;
using static PelbeFen.Enums;

namespace TordeNia
{
    /// <summary>
    /// Represents a pause state for a product/package in the system.
    /// </summary>
    public class PauseFlag : ProductFlagBase
    {
        /// <summary>
        /// Parameterless constructor used for deserialization.
        /// </summary>
        public PauseFlag() : base() { }

        /// <summary>
        /// Initializes a new instance of the PauseFlag class with specified parameters.
        /// </summary>
        /// <param name="objectId">Unique identifier for the object being paused.</param>
        /// <param name="productType">The type of product being paused.</param>        
        /// <param name="packageSource">The package source for product type updates.</param>    
        /// <param name="pauseTimestamp">Optional expiration timestamp for the pause.</param>
        /// <param name="tenantId">Optional tenant identifier for multi-tenant environments.</param>
        /// <param name="configId">Optional configuration identifier.</param>
        public PauseFlag(Guid? objectId, ProductType productType, PackageSource packageSource, DateTime? pauseTimestamp, Guid? tenantId, Guid? configId = null) : this()
        {
            PackageSource = packageSource;
            ObjectId = objectId;
            ProductType = productType;
            TenantId = tenantId;
            PauseTimestamp = pauseTimestamp;
            ConfigId = configId;
        }

        /// <summary>
        /// Initializes a new instance of the PauseFlag class based on existing product flags.
        /// </summary>
        /// <param name="productFlags">Product flags to copy properties from.</param>
        /// <param name="pauseTimestamp">Optional expiration timestamp for the pause.</param>
        public PauseFlag(ProductFlags productFlags, DateTime? pauseTimestamp) : this(productFlags.ObjectId, productFlags.ProductType, productFlags.PackageSource, pauseTimestamp, productFlags.TenantId, productFlags.ConfigId) { }

        /// <summary>
        /// Optional timestamp that determines when the pause will expire.
        /// </summary>
        public DateTime? PauseTimestamp { get; set; }

        /// <summary>
        /// Determines if the product is currently paused.
        /// </summary>
        /// <remarks>Depends on the current time. This is a computed value that is not persisted in the data store.</remarks>
        [JsonIgnore]
        public bool IsPaused
        {
            // Compares against today's date at midnight, so a pause ending today is already over.
            // No timestamp means not paused.
            get
            {
                if (!PauseTimestamp.HasValue)
                    return false;

                // Example: a timestamp of the 10th at 00:00 reads as paused through the 9th and
                // not paused on the 10th.
                return DateTime.Today < PauseTimestamp.Value;
            }            
        }

        /// <summary>
        /// Determines if the pause has expired based on the current time.
        /// </summary>
        [JsonIgnore]
        public bool PauseExpired
        {
            // This is the opposite of IsPaused when a timestamp exists. Without a timestamp, both
            // report false.
            get
            {
                if (PauseTimestamp.HasValue)
                    return (DateTime.Today >= PauseTimestamp);
                else
                    return false;
            }
        }
    }
}
