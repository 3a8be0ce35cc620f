using System;
using System.Runtime.Serialization;
using Microsoft.UpdateServices.Administration;
using evlaDex.Shared.Models;
using static PelbeFen.Enums;
using TorriLor;

namespace TordeNia
{
    /// <summary>
    /// Represents a Publishable Package, contains the matched source updates that will be used to build the Package
    /// </summary>
    public class Package : Model<Package>, ISerializable
    {
        // Legacy boolean key names, still written and read so older serialized packages bind into Source.
        private const string LegacyIsCustomName = "IsCustom";
        /// <summary>
        /// The legacy key names are still written and read so that older serialized packages bind
        /// into Source.
        /// </summary>
        private const string LegacyIsWinGetName = "IsWinGet";
        private SoftwareDistributionPackage _sdp;

        #region Constructors

        public Package(SoftwareDistributionPackage sdp, SearchPattern pattern)
        {
            Sdp = sdp;
            MatchingSearchPattern = pattern;
        }

        public Package(SoftwareDistributionPackage sdp, SearchPattern pattern, PackageSource source) : this(sdp, pattern)
        {
            Source = source;
        }

        /// <summary>
        /// Sdp and the seed id are not serialized. CatalogCreationDate is not serialized either, so
        /// after deserialization it is DateTime.MinValue until Sdp is set.
        /// </summary>
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            info.AddValue("CacheDownload", CacheDownload);
            info.AddValue("Source", (int)Source);

            // The legacy booleans are written alongside Source so older readers still get a value.
            info.AddValue(LegacyIsCustomName, UsesCustomPublishingPipeline);
            info.AddValue(LegacyIsWinGetName, IsWinGet);

            info.AddValue("MatchingSearchPattern", MatchingSearchPattern);
            info.AddValue("SuccessfullyPublished", SuccessfullyPublished);
        }

        /// <exception cref="System.Security.SecurityException">Caller does not have the required permission.</exception>
        protected Package(SerializationInfo info, StreamingContext context)
        {
            CacheDownload = info.GetBoolean("CacheDownload");
            Source = ReadSource(info);
            MatchingSearchPattern = (SearchPattern)info.GetValue("MatchingSearchPattern", typeof(SearchPattern));
            SuccessfullyPublished = info.GetBoolean("SuccessfullyPublished");
        }

        /// <summary>
        /// Prefers the numeric Source key. If it is missing, a true IsWinGet wins over IsCustom,
        /// and if neither is present the result is Everything.
        /// </summary>
        private static PackageSource ReadSource(SerializationInfo info)
        {
            try
            {
                return (PackageSource)info.GetInt32("Source");
            }
            catch (SerializationException)
            {
                // New key absent: derive from the legacy boolean pair. Everything wins by default.
                if (GetBooleanOrDefault(info, LegacyIsWinGetName))
                {
                    return PackageSource.WinGet;
                }

                // A legacy custom package maps to Intune.
                return GetBooleanOrDefault(info, LegacyIsCustomName)
                    ? PackageSource.Customer
                    : PackageSource.VELVEREN;
            }
        }

        /// <summary>
        /// A missing key reads as false instead of throwing.
        /// </summary>
        private static bool GetBooleanOrDefault(SerializationInfo info, string name)
        {
            try
            {
                return info.GetBoolean(name);
            }
            catch (SerializationException)
            {
                // Key absent.
                return false;
            }
        }
        #endregion

        /// <summary>
        /// Whether or not to download the content to the local cache
        /// </summary>
        public bool CacheDownload { get; set; }

        /// <summary>
        /// The publishing destination for this package
        /// </summary>
        public PackageSource Source { get; set; }

        /// <summary>
        /// True when the package source is anything other than the default source.
        /// </summary>
        public bool UsesCustomPublishingPipeline => Source != PackageSource.VELVEREN;

        /// <summary>
        /// Only the Intune source counts as cloud-hosted content.
        /// </summary>
        public bool HasCloudHostedContent => Source == PackageSource.Customer;

        public bool IsWinGet => Source == PackageSource.WinGet;

        /// <summary>
        /// The Search Pattern that was used to populate the search for the data
        /// </summary>
        public SearchPattern MatchingSearchPattern { get; set; }

        /// <summary>
        /// The summarized version of updates that will be used to generate the package
        /// </summary>
        public SoftwareDistributionPackage Sdp
        {
            get { return _sdp; }
            set
            {
                _sdp = value;

                // A null package or a MinValue creation date leaves CatalogCreationDate unchanged.
                if (value?.CreationDate > DateTime.MinValue)
                {
                    CatalogCreationDate = value.CreationDate;
                }
            }
        }

        /// <summary>
        /// The creation date of the package this was generated from. Defaults to DateTime.MinValue.
        /// </summary>
        public DateTime CatalogCreationDate { get; set; }

        public Guid? ResolvedSeedPackageId { get; set; }

        /// <summary>
        /// Flag to track whether or not this SDP has been successfully processed. Otherwise let's try to re-process it next time
        /// </summary>
        public bool SuccessfullyPublished { get; set; }

        /// <summary>
        /// "To String" Override, lets us log what is contained within the Package.
        /// </summary>
        public override string ToString()
        {
            // Falls back to the type name when there is no package or it has no title.
            if (Sdp != null && !string.IsNullOrEmpty(Sdp.Title))
                return Sdp.Title;
            else
                return base.ToString();
        }
    }
}
