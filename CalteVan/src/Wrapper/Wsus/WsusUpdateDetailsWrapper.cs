/*
 * Presents one WsusUpdateDto as read-only display values for a details view. Each property reads
 * the wrapped update on every call, turning enums, ids and dates into text and null strings into
 * empty ones. Several text values come paired with a Has flag that a view can use to hide an empty
 * section. The class stores no other state and raises no change notifications itself.
 */
using TordeNia.Wsus;
using CalteVan.UIResources;
using System;
using System.Collections.Generic;

namespace CalteVan.Wrapper.Wsus
{
    public class WsusUpdateDetailsWrapper : BindableBase
    {
        private readonly WsusUpdateDto _update;

        public WsusUpdateDetailsWrapper(WsusUpdateDto update)
        {
            // A null update is rejected here, so every property below can read _update without a
            // check.
            _update = update ?? throw new ArgumentNullException(nameof(update));
        }

        public WsusUpdateDto Update => _update;

        public string Title => _update.Title;
        public string State => _update.State.ToString();
        public string UpdateId => _update.ID.ToString();
        public string RevisionNumber => _update.RevisionNumber.ToString();
        /// <summary>
        /// The "G" format gives the short date and long time in the current culture.
        /// </summary>
        public string CreationDate => _update.CreationDate.ToString("G");
        public string ArrivalDate => _update.ArrivalDate.ToString("G");
        public bool IsApproved => _update.IsApproved;
        public bool IsDeclined => _update.IsDeclined;
        public bool IsSuperseded => _update.IsSuperseded;
        public bool IsExpired => _update.PublicationState == PelbeFen.Enums.WsusPublicationState.Expired;
        public string MoreInfoUrl => _update.MoreInfoUrl ?? string.Empty;
        public bool HasMoreInfoUrl => !string.IsNullOrWhiteSpace(_update.MoreInfoUrl);
        public string SupportUrl => _update.SupportUrl ?? string.Empty;
        public bool HasSupportUrl => !string.IsNullOrWhiteSpace(_update.SupportUrl);
        public string Description => _update.Description ?? string.Empty;
        public string FileName => _update.FileName ?? string.Empty;
        public string Digest => _update.Digest ?? string.Empty;
        public bool HasDigest => !string.IsNullOrWhiteSpace(_update.Digest);
        public string CommandLine => _update.CommandLine ?? string.Empty;
        public string Classification => _update.Classification.ToString();
        public string SecurityRating => _update.SecurityRating.ToString();
        /// <summary>
        /// The result is empty when the list is null or empty; otherwise the ids are joined by a
        /// comma and a space.
        /// </summary>
        public string CveIds => _update.CveIds != null && _update.CveIds.Count > 0
            ? string.Join(", ", _update.CveIds)
            : string.Empty;
        public bool HasContentPaths => _update.ContentPaths != null && _update.ContentPaths.Count > 0;
        /// <summary>
        /// The paths are listed one per line, using the platform newline.
        /// </summary>
        public string ContentPathsDisplay => _update.ContentPaths != null && _update.ContentPaths.Count > 0
            ? string.Join(Environment.NewLine, _update.ContentPaths)
            : string.Empty;

        /// <summary>
        /// This is true when either applicability rule has text, and a missing rules object counts
        /// as no data.
        /// </summary>
        public bool HasSdpData => !string.IsNullOrEmpty(_update.ApplicabilityRules?.IsInstallableRule)
                                || !string.IsNullOrEmpty(_update.ApplicabilityRules?.IsInstalledRule);
        public bool IsSdpDataMissing => !HasSdpData;

        public bool HasSupersededPackages => _update.SupersededPackageIds != null && _update.SupersededPackageIds.Count > 0;
        public string SupersedenceStatusDisplay
        {
            get
            {
                if (!HasSupersededPackages)
                    return "This update does not supersede any other updates.";

                var count = _update.SupersededPackageIds!.Count;
                // For example, one id gives "supersedes 1 other update." and three ids give
                // "supersedes 3 other updates.".
                return $"This update supersedes {count} other update{(count == 1 ? "" : "s")}.";
            }
        }

        /// <summary>
        /// A null list is replaced by an empty array, so bindings always receive a collection.
        /// </summary>
        public IReadOnlyList<SupersededUpdateInfo> SupersededUpdates => (IReadOnlyList<SupersededUpdateInfo>)_update.SupersededUpdates ?? Array.Empty<SupersededUpdateInfo>();
    }
}
