/*
 * Picks a publish action from three flags in priority order; a product that is not metadata-only
 * gets full content whatever the other two flags say.
 */
using PelbeFen;

namespace NorviNor;

public static class WsusRepublishResolver
{
    public static MetadataPublishedUpdateAction ResolveMetadataPublishedAction(
        bool isMetadataOnlyProduct,
        bool republishRequested,
        bool isNewerInCatalog)
    {
        if (!isMetadataOnlyProduct)
            return MetadataPublishedUpdateAction.PublishFullContent;

        // A republish request wins even when the catalog has nothing newer.
        if (republishRequested)
            return MetadataPublishedUpdateAction.RepublishMetadata;

        if (!isNewerInCatalog)
            return MetadataPublishedUpdateAction.None;

        return MetadataPublishedUpdateAction.ReviseMetadata;
    }

    public static bool ShouldRepublishAsMetadata(bool isMetadataOnlyProduct)
    {
        return isMetadataOnlyProduct;
    }
}
