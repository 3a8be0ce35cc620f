/*
 * Chooses what to do with an update that is already published, based on three flags.
 */
using PelbeFen;
using TordeNia;
using TordeNia.Intune;

namespace NorviNor
{
    /// <summary>
    /// Resolves the action taken when a catalog UpdateId is already published in WSUS.
    /// </summary>
    public static class WsusRepublishResolver
    {
        /// <summary>
        /// The checks run in order, and the first one that matches decides the result. For example,
        /// (true, false, true) gives ReviseMetadata, and (true, false, false) gives None.
        /// </summary>
        public static MetadataPublishedUpdateAction ResolveMetadataPublishedAction(bool isMetadataOnlyProduct, bool republishRequested, bool isNewerInCatalog)
        {
            // A product that is not metadata-only always gets PublishFullContent, whatever the
            // other two flags are.
            if (!isMetadataOnlyProduct)
            {
                return MetadataPublishedUpdateAction.PublishFullContent;
            }

            if (republishRequested)
            {
                return MetadataPublishedUpdateAction.RepublishMetadata;
            }

            if (!isNewerInCatalog)
            {
                return MetadataPublishedUpdateAction.None;
            }

            return MetadataPublishedUpdateAction.ReviseMetadata;
        }

        public static bool ShouldRepublishAsMetadata(bool isMetadataOnlyProduct)
        {
            // The answer depends only on whether the product is metadata-only.
            return isMetadataOnlyProduct;
        }
    }
}
