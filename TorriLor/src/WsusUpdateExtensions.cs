/*
 * Converts update properties from the WSUS administration API into this program's own enums and a
 * plain string. Each method is a stateless extension on IUpdate that reads one property and maps
 * it through a switch. Every switch ends in a default branch, so an unlisted value gives Unknown
 * or None rather than throwing. The methods share no state and can be called in any order.
 */
using Microsoft.UpdateServices.Administration;
using static PelbeFen.Enums;

namespace TorriLor;

/// <summary>
///     WSUS Helper Extensions for Update Containers
/// </summary>
public static class WsusUpdateExtensions
{
    /// <summary>
    /// Only Expired and Published get their own values; every other publication state falls to
    /// Unknown.
    /// </summary>
    public static WsusPublicationState GetPublicationState(this IUpdate update)
    {
        switch (update.PublicationState)
        {
            case PublicationState.Expired:
                return WsusPublicationState.Expired;
            case PublicationState.Published:
                return WsusPublicationState.Published;
            default:
                return WsusPublicationState.Unknown;
        }
    }

    /// <summary>
    /// Maps the server update state onto the nearest install state; None, UnknownToAllUpstreamServers
    /// and any value not listed give Unknown.
    /// </summary>
    public static WsusUpdateState GetState(this IUpdate update)
    {
        switch (update.State)
        {
            // Active is the only server state that maps to Ready.
            case UpdateState.Active:
                return WsusUpdateState.Ready;
            // Declined and Obsolete map to NotNeeded, whether they hold locally or in all upstream
            // servers, while Expired alone maps to InstallationImpossible.
            case UpdateState.Declined:
                return WsusUpdateState.NotNeeded;
            case UpdateState.DeclinedInAllUpstreamServers:
                return WsusUpdateState.NotNeeded;
            case UpdateState.Expired:
                return WsusUpdateState.InstallationImpossible;
            case UpdateState.Obsolete:
                return WsusUpdateState.NotNeeded;
            case UpdateState.ObsoleteInAllUpstreamServers:
                return WsusUpdateState.NotNeeded;
            case UpdateState.UnknownToAllUpstreamServers:
                return WsusUpdateState.Unknown;
            case UpdateState.None:
                return WsusUpdateState.Unknown;
            default:
                return WsusUpdateState.Unknown;
        }
    }

    public static WsusSecurityRating GetSecurityRating(this IUpdate update)
    {
        // Unspecified and any unlisted severity both map to None.
        switch (update.MsrcSeverity)
        {
            // Each named severity maps to the rating of the same name. For example, Moderate gives
            // Moderate.
            case MsrcSeverity.Critical:
                return WsusSecurityRating.Critical;
            case MsrcSeverity.Important:
                return WsusSecurityRating.Important;
            case MsrcSeverity.Low:
                return WsusSecurityRating.Low;
            case MsrcSeverity.Moderate:
                return WsusSecurityRating.Moderate;
            case MsrcSeverity.Unspecified:
                return WsusSecurityRating.None;
            default:
                return WsusSecurityRating.None;
        }
    }

    public static WsusPackageUpdateClassification GetClassification(this IUpdate update)
    {
        // Matching is on the classification title text and is case sensitive, so a localised or
        // differently cased title maps to Unknown.
        switch (update.UpdateClassificationTitle)
        {
            // Most titles map to the member of the same name with the spaces dropped. For example,
            // "Critical Updates" gives CriticalUpdates.
            case "Updates":
                return WsusPackageUpdateClassification.Updates;
            case "Critical Updates":
                return WsusPackageUpdateClassification.CriticalUpdates;
            case "Security Updates":
                return WsusPackageUpdateClassification.SecurityUpdates;
            case "Feature Packs":
                return WsusPackageUpdateClassification.FeaturePacks;
            case "Definition Updates":
                // The enum has no member for definition updates, so they map to Unknown.
                return WsusPackageUpdateClassification.Unknown;
            case "Service Packs":
                return WsusPackageUpdateClassification.ServicePacks;
            case "Tools":
                return WsusPackageUpdateClassification.Tools;
            case "Hotfixes":
                return WsusPackageUpdateClassification.Hotfixes;
            case "Drivers":
                return WsusPackageUpdateClassification.Drivers;
            default:
                return WsusPackageUpdateClassification.Unknown;
        }
    }

    /// <summary>
    /// Only the first additional information URL is returned, and any others are ignored.
    /// </summary>
    public static string GetMoreInfoUrl(this IUpdate update)
    {
        // The null check comes before Count, so an update with no URL collection returns an empty
        // string instead of throwing.
        if (update.AdditionalInformationUrls != null && update.AdditionalInformationUrls.Count > 0)
        {
            return update.AdditionalInformationUrls[0].ToString();
        }

        // Callers get an empty string, never null, when there is no URL.
        return string.Empty;
    }
}
